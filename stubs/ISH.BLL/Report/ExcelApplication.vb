' Stand-in for the Excel automation server ("Excel.Application", which is not here): the objects FBerichte drives
' late-bound after CreateObject("Excel.Application"). They keep what they are given (cell values and the formatting
' asked for) in memory; nothing is shown or saved.
Imports System.Runtime.InteropServices

Namespace ISH.BLL.Report

    <ComVisible(True), ProgId("Excel.Application")>
    Public Class ExcelApplication
        Private ReadOnly m_Workbooks As New ExcelWorkbooks

        ''' <summary>
        ''' Setting Visible only stores the flag here; no window appears, whereas in Excel True
        ''' shows the application window.
        ''' </summary>
        Public Property Visible As Boolean

        Public ReadOnly Property Workbooks As ExcelWorkbooks
            Get
                Return m_Workbooks
            End Get
        End Property

        Public ReadOnly Property Workbooks(index As Object) As ExcelWorkbook
            Get
                Return m_Workbooks(index)
            End Get
        End Property

        ''' <summary>The worksheets of the active (last added) workbook.</summary>
        Public ReadOnly Property Worksheets As ExcelWorksheets
            Get
                If m_Workbooks.Items.Count = 0 Then Throw New InvalidOperationException("There is no open workbook.")
                Return m_Workbooks.Items(m_Workbooks.Items.Count - 1).Worksheets
            End Get
        End Property

        Public ReadOnly Property Worksheets(index As Object) As ExcelWorksheet
            Get
                Return Worksheets()(index)
            End Get
        End Property
    End Class

    <ComVisible(True)>
    Public Class ExcelWorkbooks
        Friend ReadOnly Items As New List(Of ExcelWorkbook)

        ''' <summary>Adds a new workbook with one empty worksheet.</summary>
        Public Function Add() As ExcelWorkbook
            Dim book As New ExcelWorkbook
            Items.Add(book)
            Return book
        End Function

        ''' <summary>The workbook at the 1-based position.</summary>
        Default Public ReadOnly Property Item(index As Object) As ExcelWorkbook
            Get
                Return Items(CInt(index) - 1)
            End Get
        End Property
    End Class

    <ComVisible(True)>
    Public Class ExcelWorkbook
        Private ReadOnly m_Worksheets As New ExcelWorksheets

        Public ReadOnly Property Worksheets As ExcelWorksheets
            Get
                Return m_Worksheets
            End Get
        End Property
    End Class

    <ComVisible(True)>
    Public Class ExcelWorksheets
        ''' <summary>
        ''' A new workbook here always holds one sheet named Tabelle1; Excel creates as many sheets
        ''' as its SheetsInNewWorkbook option asks.
        ''' </summary>
        Private ReadOnly m_Items As New List(Of ExcelWorksheet) From {New ExcelWorksheet("Tabelle1")}

        ''' <summary>The worksheet at the 1-based position, or the one with that name.</summary>
        Default Public ReadOnly Property Item(index As Object) As ExcelWorksheet
            Get
                If TypeOf index Is String Then Return m_Items.First(Function(s) String.Equals(s.Name, CStr(index), StringComparison.OrdinalIgnoreCase))
                Return m_Items(CInt(index) - 1)
            End Get
        End Property
    End Class

    <ComVisible(True)>
    Public Class ExcelWorksheet
        Friend Const MaxRow As Integer = 1048576
        Friend Const MaxColumn As Integer = 16384

        Friend ReadOnly Name As String
        ''' <summary>The cell values by (row, column), 1-based.</summary>
        Friend ReadOnly Cells As New Dictionary(Of (Row As Integer, Column As Integer), Object)
        ''' <summary>The formatting and actions asked for, in order: (range address, what, value).</summary>
        Friend ReadOnly Settings As New List(Of (Address As String, Setting As String, Value As Object))

        Friend Sub New(name As String)
            Me.Name = name
        End Sub

        ''' <summary>A range such as "A1", "A1:AZ20" or "A:Z".</summary>
        Public Function Range(address As String) As ExcelRange
            Return New ExcelRange(Me, address)
        End Function

        ''' <summary>Whole columns such as "A:H".</summary>
        Public Function Columns(address As String) As ExcelRange
            Return New ExcelRange(Me, address)
        End Function

        ''' <summary>The smallest range holding every filled cell (A1 when none is filled).</summary>
        Public ReadOnly Property UsedRange As ExcelRange
            Get
                ' Only cells holding a value count here; Excel's UsedRange also takes in cells
                ' that are only formatted.
                Dim filled = Cells.Where(Function(c) c.Value IsNot Nothing).Select(Function(c) c.Key).ToList()
                If filled.Count = 0 Then Return New ExcelRange(Me, 1, 1, 1, 1)
                Return New ExcelRange(Me, filled.Min(Function(k) k.Row), filled.Min(Function(k) k.Column), filled.Max(Function(k) k.Row), filled.Max(Function(k) k.Column))
            End Get
        End Property
    End Class

    <ComVisible(True)>
    Public Class ExcelRange
        Private ReadOnly m_Sheet As ExcelWorksheet
        Private ReadOnly m_FirstRow, m_FirstColumn, m_LastRow, m_LastColumn As Integer

        Friend Sub New(sheet As ExcelWorksheet, address As String)
            m_Sheet = sheet
            ' Only one area is read here; Excel also accepts comma-separated areas,
            ' sheet-qualified addresses and defined names.
            Dim parts As String() = address.Replace("$", "").ToUpperInvariant().Split(":"c)
            ParseCell(parts(0), m_FirstRow, m_FirstColumn, True)
            ParseCell(parts(parts.Length - 1), m_LastRow, m_LastColumn, False)
        End Sub

        Friend Sub New(sheet As ExcelWorksheet, firstRow As Integer, firstColumn As Integer, lastRow As Integer, lastColumn As Integer)
            m_Sheet = sheet
            m_FirstRow = firstRow
            m_FirstColumn = firstColumn
            m_LastRow = lastRow
            m_LastColumn = lastColumn
        End Sub

        ''' <summary>Reads "B7", "B" (a whole column) or "7" (a whole row) into row and column.</summary>
        Private Shared Sub ParseCell(text As String, ByRef row As Integer, ByRef column As Integer, isFirst As Boolean)
            Dim letters As String = New String(text.TakeWhile(Function(ch) Char.IsLetter(ch)).ToArray())
            Dim digits As String = text.Substring(letters.Length)
            column = 0
            For Each ch In letters
                column = column * 26 + (AscW(ch) - AscW("A"c) + 1)
            Next
            If column = 0 Then column = If(isFirst, 1, ExcelWorksheet.MaxColumn)
            row = If(digits = "", If(isFirst, 1, ExcelWorksheet.MaxRow), Integer.Parse(digits))
        End Sub

        Private ReadOnly Property Address As String
            Get
                Return $"R{m_FirstRow}C{m_FirstColumn}:R{m_LastRow}C{m_LastColumn}"
            End Get
        End Property

        ''' <summary>One cell: its value; more cells: a 1-based two-dimensional array of their values. Setting an array fills the cells from it, any other value goes into every cell.</summary>
        Public Property Value As Object
            Get
                If m_FirstRow = m_LastRow AndAlso m_FirstColumn = m_LastColumn Then Return CellValue(m_FirstRow, m_FirstColumn)
                Dim values As Array = Array.CreateInstance(GetType(Object), {m_LastRow - m_FirstRow + 1, m_LastColumn - m_FirstColumn + 1}, {1, 1})
                For r As Integer = m_FirstRow To m_LastRow
                    For c As Integer = m_FirstColumn To m_LastColumn
                        values.SetValue(CellValue(r, c), r - m_FirstRow + 1, c - m_FirstColumn + 1)
                    Next
                Next
                Return values
            End Get
            Set(value As Object)
                Dim values As Array = TryCast(value, Array)
                ' A one-dimensional array goes whole into every cell here, whereas Excel spreads
                ' its items across the range's columns.
                If values IsNot Nothing AndAlso values.Rank = 2 Then
                    Dim rowBase As Integer = values.GetLowerBound(0)
                    Dim columnBase As Integer = values.GetLowerBound(1)
                    ' Cells beyond a smaller array keep their old values here; Excel fills them
                    ' with #N/A.
                    For r As Integer = 0 To Math.Min(values.GetLength(0), m_LastRow - m_FirstRow + 1) - 1
                        For c As Integer = 0 To Math.Min(values.GetLength(1), m_LastColumn - m_FirstColumn + 1) - 1
                            SetCellValue(m_FirstRow + r, m_FirstColumn + c, values.GetValue(rowBase + r, columnBase + c))
                        Next
                    Next
                Else
                    For r As Integer = m_FirstRow To m_LastRow
                        For c As Integer = m_FirstColumn To m_LastColumn
                            SetCellValue(r, c, value)
                        Next
                    Next
                End If
            End Set
        End Property

        ''' <summary>The same as Value.</summary>
        Public Property Value2 As Object
            Get
                ' Value2 gives the same as Value here; Excel's Value2 returns Date and Currency
                ' cells as Double.
                Return Value
            End Get
            Set(value As Object)
                Me.Value = value
            End Set
        End Property

        Private Function CellValue(row As Integer, column As Integer) As Object
            Dim result As Object = Nothing
            m_Sheet.Cells.TryGetValue((row, column), result)
            Return result
        End Function

        Private Sub SetCellValue(row As Integer, column As Integer, value As Object)
            If value Is Nothing Then m_Sheet.Cells.Remove((row, column)) Else m_Sheet.Cells((row, column)) = value
        End Sub

        Public Property NumberFormat As Object
            Get
                ' Only a format set on exactly this address is found, else Nothing; Excel reports
                ' the cells' real format, General by default.
                Return LastSetting("NumberFormat")
            End Get
            Set(value As Object)
                m_Sheet.Settings.Add((Address, "NumberFormat", value))
            End Set
        End Property

        Public ReadOnly Property Font As ExcelFont
            Get
                Return New ExcelFont(Me)
            End Get
        End Property

        ''' <summary>The whole columns of the range.</summary>
        Public ReadOnly Property EntireColumn As ExcelRange
            Get
                Return New ExcelRange(m_Sheet, 1, m_FirstColumn, ExcelWorksheet.MaxRow, m_LastColumn)
            End Get
        End Property

        ''' <summary>
        ''' AutoFilter, AutoFit and Select are only recorded; nothing is filtered, sized or selected
        ''' as in Excel.
        ''' </summary>
        Public Sub AutoFilter()
            m_Sheet.Settings.Add((Address, "AutoFilter", True))
        End Sub

        Public Sub AutoFit()
            m_Sheet.Settings.Add((Address, "AutoFit", True))
        End Sub

        Public Sub [Select]()
            m_Sheet.Settings.Add((Address, "Select", True))
        End Sub

        Friend Sub AddSetting(setting As String, value As Object)
            m_Sheet.Settings.Add((Address, setting, value))
        End Sub

        Friend Function LastSetting(setting As String) As Object
            Dim found = m_Sheet.Settings.LastOrDefault(Function(s) s.Address = Address AndAlso s.Setting = setting)
            Return found.Value
        End Function
    End Class

    <ComVisible(True)>
    Public Class ExcelFont
        Private ReadOnly m_Range As ExcelRange

        Friend Sub New(range As ExcelRange)
            m_Range = range
        End Sub

        Public Property Bold As Object
            Get
                Return m_Range.LastSetting("Bold")
            End Get
            Set(value As Object)
                m_Range.AddSetting("Bold", value)
            End Set
        End Property
    End Class
End Namespace
