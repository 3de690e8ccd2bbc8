' A checkable tree node for a document word under a category. Checking or unchecking a leaf
' rewrites two semicolon-separated values stored per app space and key: DOC_CATEGORIES, a set of
' category ids, and DOC_WORDS, a list of "categoryId,wordId" pairs. Checking a node with children
' copies the state to each child, and each child's own PropertyChanged then does the database
' work. The child list is created empty the first time Children is read.
Imports ISH.BLL
Imports ISH.Wpf.Controls.VTreeView
Imports System.Collections.Generic
Imports System.Linq
Imports ISH.BLL.Extensions
Imports Microsoft.Practices.ObjectBuilder2
Imports System.ComponentModel
Imports System.Windows
Imports ISH.Wpf.Controls.VTreeView.Commands
Public Class DocCategorieNode
    Inherits TreeNode


    Private m_Id As String
    Private m_WordID As String



    Private m_Children As List(Of TreeNode)
    Private m_AppSpaceUID As String
    Private m_Key As String
    ''' <summary>
    ''' Stays False while the constructor assigns IsChecked, so that assignment triggers no database
    ''' writes.
    ''' </summary>
    Private m_IsInitialized As Boolean = False
    ''' <summary>
    ''' When False, IsChecked changes neither cascade nor write to the database.
    ''' </summary>
    Private m_EventsEnabled As Boolean = True

    Public Shared ReadOnly Property TempTree As Dictionary(Of String, List(Of HIDNode))
        Get
            Return m_TempTree
        End Get
    End Property

    Private Shared m_TempTree As New Dictionary(Of String, List(Of HIDNode))


    Private m_Parent As DocCategorieNode

    Public Overrides Property Name As String

    Public Property Text As String

    Public Sub New(ID As String, WordID As String, Name As String, IsAssigned As Boolean, AppSpaceUID As String, Key As String, Parentnode As DocCategorieNode)
        Text = Name
        m_Id = ID
        m_WordID = WordID

        m_AppSpaceUID = AppSpaceUID
        m_Key = Key


        m_Parent = Parentnode

        CheckBoxVisibility = Visibility.Visible
        ' Set before m_IsInitialized becomes True, so the handler ignores it.
        IsChecked = IsAssigned
        m_IsInitialized = True
    End Sub

    Public Overrides ReadOnly Property Children As System.Collections.Generic.ICollection(Of TreeNode)
        Get
            If m_Children Is Nothing Then
                UpdateChildren()
            End If
            Return m_Children
        End Get
    End Property

    ''' <summary>
    ''' Unlike Children, this does not create the list, so it is False until Children has been read
    ''' and filled.
    ''' </summary>
    Public Overrides ReadOnly Property HasChildren As Boolean
        Get
            Return (m_Children IsNot Nothing AndAlso m_Children.Count > 0)
        End Get
    End Property

    Public ReadOnly Property ID() As String
        Get
            Return m_Id
        End Get
    End Property

    Public ReadOnly Property WordID() As String
        Get
            Return m_WordID
        End Get
    End Property

    ''' <summary>
    ''' The Boolean is returned in its string form, "True" or "False".
    ''' </summary>
    Public ReadOnly Property IsInitialized() As String
        Get
            Return m_IsInitialized
        End Get
    End Property

    Private Sub HIDNode_PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Handles Me.PropertyChanged
        If m_IsInitialized AndAlso m_EventsEnabled Then
            If e.PropertyName = "IsChecked" Then

                'set all children to the same value
                If Me.HasChildren Then
                    ' DirectCast throws if a child is not a DocCategorieNode. Each changed child
                    ' raises its own event, so the update recurses down to the leaves.
                    For Each child In Me.Children
                        Dim HIDChild As DocCategorieNode = DirectCast(child, DocCategorieNode)
                        If HIDChild.IsChecked <> Me.IsChecked Then
                            HIDChild.IsChecked = Me.IsChecked
                        End If
                    Next
                Else 'no children...add or remove this hid

                    ' A leaf reads the current stored values for its app space and key.
                    Dim resultdt As DataTable = DBLayerDOX.GetValueOfNodes(Database.m_DataSource, m_AppSpaceUID, m_Key, "DOC_CATEGORIES")
                    Dim resultdtword As DataTable = DBLayerDOX.GetValueOfNodes(Database.m_DataSource, m_AppSpaceUID, m_Key, "DOC_WORDS")

                    'get or create rows
                    If resultdt.Rows.Count = 0 Then
                        CreateNodeRow("DOC_CATEGORIES")
                    End If
                    If resultdtword.Rows.Count = 0 Then
                        CreateNodeRow("DOC_WORDS")
                    End If

                    Dim catid As String = If(resultdt.Rows.Count = 0, "", resultdt.Rows(0)("VALUE").ToString)
                    Dim catwordid As String = If(resultdtword.Rows.Count = 0, "", resultdtword.Rows(0)("VALUE").ToString)


                    ' Example: "4;9;" gives the set {4, 9}.
                    Dim hids As New HashSet(Of String)(catid.Split({";"c}, StringSplitOptions.RemoveEmptyEntries))
                    Dim dict As New Dictionary(Of String, HashSet(Of String))
                    ' Example: "4,11;4,12;9,3;" groups into 4 → {11, 12} and 9 → {3}. A pair
                    ' without a comma throws.
                    For Each pair In catwordid.TrimEnd(";").Split(";")
                        If pair <> "" Then
                            Dim hidid As String = pair.Split(",")(0)
                            Dim wordid As String = pair.Split(",")(1)
                            dict.TryAdd(hidid)
                            dict(hidid).Add(wordid)
                        End If

                    Next


                    If Me.IsChecked Then

                        'add this hid to the catId String
                        hids.Add(ID)

                        'add this wordid to the catwordid String
                        dict.TryAdd(ID)
                        If dict(ID).Contains(WordID) = False Then
                            dict(ID).Add(WordID)
                        End If

                    Else

                        'check if any other word in the same Category is checked.
                        Dim anywordchecked As Boolean = True
                        For Each child As DocCategorieNode In m_Parent.Children
                            If child.WordID <> Me.WordID AndAlso child.IsChecked Then
                                anywordchecked = False
                                Exit For
                            End If
                        Next
                        'if no other word is checked then remove hid from catid
                        If anywordchecked AndAlso hids.Contains(ID) Then
                            hids.Remove(ID)
                        End If
                        'remove this wordid from the catwordid String
                        If dict.ContainsKey(ID) Then dict(ID).Remove(WordID)


                    End If
                    ' Written with a trailing semicolon, e.g. {4, 9} becomes "4;9;".
                    DBLayerDOX.UpdateValues(Database.m_DataSource, m_AppSpaceUID, m_Key, "DOC_CATEGORIES", $"{hids.JoinStrings(";")};")
                    ' Re-serialises the pairs per category, e.g. 4 → {11, 12} becomes "4,11;4,12"
                    ' before the trailing semicolon is added; the reading loop skips empty pairs.
                    catwordid = dict.JoinStrings(";", Function(p) p.Value.ToList.ConvertAll(Function(wid) $"{p.Key},{wid}").JoinStrings(";"))
                    DBLayerDOX.UpdateValues(Database.m_DataSource, m_AppSpaceUID, m_Key, "DOC_WORDS", $"{catwordid};")
                End If


            End If

        End If

        ' Handled whether or not the node is initialised. The notification makes the view read
        ' Children, which creates the list on first access.
        If e.PropertyName = "IsExpanded" Then
            If IsExpanded Then
                OnPropertyChanged("Children")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Replaces any existing children with a new empty list.
    ''' </summary>
    Public Overrides Sub UpdateChildren()
        m_Children = New List(Of TreeNode)()

        OnPropertyChanged("Children")


    End Sub


    ''' <summary>
    ''' Creates an empty stored record under the given name for this node's app space and key.
    ''' </summary>
    Public Sub CreateNodeRow(ByVal name As String)
        DBLayerDOX.CreateDoc(Database.m_DataSource, m_AppSpaceUID, m_Key, name)
    End Sub


End Class
