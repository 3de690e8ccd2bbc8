Imports System.IO
Public Class FDirToGroup

    Dim m_ProjectDirectories As New Dictionary(Of String, String)
    Dim m_ProjectGroups As New List(Of String)
    Dim m_Depth As Integer = 0
    Const m_MaxDepth = 2
    Dim m_DirectoriesMissingGroup As New List(Of String)
    Public Sub New(ByVal RootDir As String, ByVal Groups As List(Of String))
        MyBase.New
        Try

            'This call is required by the designer.
            Me.InitializeComponent()

            'Add any initialization after the InitializeComponent() call.
            GetDirectoryList(RootDir)
            GetGroupList(Groups)

            'Check every directory for corresponding group
            For Each s In m_ProjectDirectories.Keys
                If m_ProjectGroups.Contains(m_ProjectDirectories(s)) = False Then
                    m_DirectoriesMissingGroup.Add(s)
                End If
            Next
            lvDir.ItemsSource = m_DirectoriesMissingGroup
        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Critical, "Fehler...")
        End Try
    End Sub

    Private Sub GetDirectoryList(ByVal RootDir As String)
        m_Depth += 1
        If System.IO.Directory.Exists(RootDir) = True Then
            Dim SubDirs() As String = System.IO.Directory.GetDirectories(RootDir)

            For Each SubDir In SubDirs

                'Check, wether directory has 6-digit orid
                If New System.IO.DirectoryInfo(SubDir).Name.Length > 6 AndAlso IsNumeric(New System.IO.DirectoryInfo(SubDir).Name.Substring(0, 6)) = True Then
                    ' Only names longer than six characters count, so a bare six-digit name is
                    ' searched further instead. A matching folder is never descended into.
                    m_ProjectDirectories.Add(SubDir, New System.IO.DirectoryInfo(SubDir).Name.Substring(0, 6))
                Else
                    'recurse
                    If m_Depth < m_MaxDepth Then
                        GetDirectoryList(SubDir)
                    End If
                End If
            Next
        End If
        ' Undoing the increment keeps sibling folders at the same depth, so the root's children
        ' and grandchildren are examined.
        m_Depth -= 1
    End Sub

    Private Sub GetGroupList(ByVal Groups As List(Of String))
        For Each g In Groups
            ' Takes the six characters before the last underscore, e.g. "ABC123456_RW" gives
            ' "123456". A name without that much text before an underscore is skipped.
            If g.LastIndexOf("_") >= 6 Then m_ProjectGroups.Add(g.Substring(g.LastIndexOf("_") - 6, 6))
        Next
    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        Dim str = ""
        For Each s In m_DirectoriesMissingGroup
            str = str & s & vbCrLf
        Next
        str = str.TrimEnd(vbCrLf.ToCharArray)
        ' Clipboard.SetText rejects an empty string.
        If str <> String.Empty Then My.Computer.Clipboard.SetText(str)
    End Sub
End Class
