' Stand-in for Excel's object model, as far as the program uses it (Application, Workbooks,
' Workbook, Sheets, Worksheet, Range, Borders, Font, Interior, PageSetup). It hands on to
' ClosedXML, so SaveAs writes a real .xlsx holding the values and formats that were set.
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel

    <ProgId("Excel.Application")>
    Public Class Application
        Public ReadOnly Property Workbooks As New Workbooks

        ''' <summary>The sheets of the workbook added last, which Excel keeps active.</summary>
        Public ReadOnly Property Sheets As Sheets
            Get
                Return Workbooks.Items.Last.Sheets
            End Get
        End Property

        ''' <summary>
        ''' Quit here drops every open workbook without saving or asking. Excel instead offers to
        ''' save unsaved changes unless its alerts are turned off.
        ''' </summary>
        Public Sub Quit()
            Workbooks.Close()
        End Sub
    End Class

    Public Class Workbooks
        Friend ReadOnly Items As New List(Of Workbook)

        Public Function Add() As Workbook
            Dim lBook As New Workbook(Me)
            Items.Add(lBook)
            Return lBook
        End Function

        Public Sub Close()
            For Each lBook As Workbook In Items.ToArray
                lBook.Close()
            Next
        End Sub
    End Class

    Public Class Workbook
        Private ReadOnly mOwner As Workbooks
        Friend ReadOnly Book As New XLWorkbook

        Friend Sub New(ByVal lOwner As Workbooks)
            mOwner = lOwner
            Book.Worksheets.Add("Sheet1")
        End Sub

        Public ReadOnly Property Sheets As New Sheets(Me)

        Public Sub SaveAs(ByVal Filename As String)
            Book.SaveAs(Filename)
        End Sub

        ''' <summary>A workbook that is closed is gone: closing it again fails, as in Excel.</summary>
        Public Sub Close(Optional ByVal SaveChanges As Object = Nothing, Optional ByVal Filename As Object = Nothing)
            If Not mOwner.Items.Contains(Me) Then Throw New COMException("The workbook has been closed.")
            ' A save happens only when a file name is passed. Excel, told to save changes without
            ' a name, saves to the workbook's own file or asks for one.
            If TypeOf SaveChanges Is Boolean AndAlso CBool(SaveChanges) AndAlso Filename IsNot Nothing Then
                SaveAs(CStr(Filename))
            End If
            mOwner.Items.Remove(Me)
        End Sub
    End Class

    Public Class Sheets
        Private ReadOnly mBook As Workbook

        Friend Sub New(ByVal lBook As Workbook)
            mBook = lBook
        End Sub

        ''' <summary>Adds a sheet before the first one, as Excel does before the active sheet.</summary>
        Public Function Add() As Worksheet
            Return New Worksheet(mBook.Book.Worksheets.Add("Sheet" & (mBook.Book.Worksheets.Count + 1), 1))
        End Function

        Default Public ReadOnly Property Item(ByVal Index As Integer) As Worksheet
            Get
                Return New Worksheet(mBook.Book.Worksheet(Index))
            End Get
        End Property
    End Class

    Public Class Worksheet
        Private ReadOnly mSheet As IXLWorksheet

        Friend Sub New(ByVal lSheet As IXLWorksheet)
            mSheet = lSheet
        End Sub

        ''' <summary>An address such as "A2", "A1:AC5" or the whole columns "A:AC".</summary>
        Public Function Range(ByVal Address As String) As Range
            ' Only addresses built from column letters are parsed. Excel also takes whole rows
            ' such as "1:3", defined names and comma-joined areas.
            Dim lParts As Match = Regex.Match(Address.ToUpper, "^([A-Z]+)(\d*)(?::([A-Z]+)(\d*))?$")
            Dim lFirstCol As Integer = XLHelper.GetColumnNumberFromLetter(lParts.Groups(1).Value)
            Dim lFirstRow As Integer = If(lParts.Groups(2).Value = "", 1, CInt(lParts.Groups(2).Value))
            If Not lParts.Groups(3).Success Then Return New Range(mSheet.Range(lFirstRow, lFirstCol, lFirstRow, lFirstCol))
            Dim lLastRow As Integer = If(lParts.Groups(4).Value = "", XLHelper.MaxRowNumber, CInt(lParts.Groups(4).Value))
            Return New Range(mSheet.Range(lFirstRow, lFirstCol, lLastRow, XLHelper.GetColumnNumberFromLetter(lParts.Groups(3).Value)))
        End Function

        Public ReadOnly Property PageSetup As PageSetup
            Get
                Return New PageSetup(mSheet.PageSetup)
            End Get
        End Property
    End Class

    Public Class Range
        Private ReadOnly mRange As IXLRange

        Friend Sub New(ByVal lRange As IXLRange)
            mRange = lRange
        End Sub

        Public Function Resize(ByVal RowSize As Integer, ByVal ColumnSize As Integer) As Range
            Dim lFirst As IXLCell = mRange.FirstCell
            Return New Range(mRange.Worksheet.Range(lFirst.Address.RowNumber, lFirst.Address.ColumnNumber,
                                                    lFirst.Address.RowNumber + RowSize - 1, lFirst.Address.ColumnNumber + ColumnSize - 1))
        End Function

        ''' <summary>
        ''' A 2-D array fills the range from its top-left corner, a 1-D array fills its first row,
        ''' any other value every cell.
        ''' </summary>
        Public WriteOnly Property Value As Object
            Set(ByVal lValue As Object)
                Dim lArray As Array = TryCast(lValue, Array)
                Dim lRows As Integer = mRange.RowCount, lCols As Integer = mRange.ColumnCount
                For r As Integer = 0 To lRows - 1
                    For c As Integer = 0 To lCols - 1
                        Dim lItem As Object = lValue
                        ' Cells beyond a smaller 2-D array keep their contents here, where Excel
                        ' writes #N/A into them. A 1-D array is not repeated down the rows as
                        ' Excel repeats it. Arrays are read from index 0, while Excel accepts any
                        ' lower bound.
                        If lArray IsNot Nothing AndAlso lArray.Rank = 2 Then
                            If r > lArray.GetUpperBound(0) OrElse c > lArray.GetUpperBound(1) Then Continue For
                            lItem = lArray.GetValue(r, c)
                        ElseIf lArray IsNot Nothing Then
                            If r > 0 OrElse c > lArray.GetUpperBound(0) Then Continue For
                            lItem = lArray.GetValue(c)
                        End If
                        SetCell(mRange.Cell(r + 1, c + 1), lItem)
                    Next
                Next
            End Set
        End Property

        ''' <summary>
        ''' As Excel does: text starting with an apostrophe is kept as text without it, and text
        ''' that reads as a number becomes a number.
        ''' </summary>
        Private Shared Sub SetCell(ByVal lCell As IXLCell, ByVal lItem As Object)
            Dim lNumber As Double
            If lItem Is Nothing OrElse IsDBNull(lItem) Then
                lCell.Clear(XLClearOptions.Contents)
            ElseIf TypeOf lItem Is String AndAlso CStr(lItem).StartsWith("'") Then
                lCell.SetValue(CStr(lItem).Substring(1))
                lCell.DataType = XLDataType.Text
            ElseIf TypeOf lItem Is String AndAlso Double.TryParse(CStr(lItem), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, lNumber) Then
                lCell.SetValue(lNumber)
            ElseIf TypeOf lItem Is String Then
                lCell.SetValue(CStr(lItem))
                lCell.DataType = XLDataType.Text
            Else
                lCell.Value = lItem
            End If
        End Sub

        Public ReadOnly Property Borders As Borders
            Get
                Return New Borders(mRange)
            End Get
        End Property

        Public ReadOnly Property Font As Font
            Get
                Return New Font(mRange.Style.Font)
            End Get
        End Property

        Public ReadOnly Property Interior As Interior
            Get
                Return New Interior(mRange.Style.Fill)
            End Get
        End Property

        Public ReadOnly Property EntireColumn As Range
            Get
                Return New Range(mRange.Worksheet.Range(1, mRange.RangeAddress.FirstAddress.ColumnNumber,
                                                        XLHelper.MaxRowNumber, mRange.RangeAddress.LastAddress.ColumnNumber))
            End Get
        End Property

        Public Sub AutoFit()
            mRange.Worksheet.Columns(mRange.RangeAddress.FirstAddress.ColumnNumber, mRange.RangeAddress.LastAddress.ColumnNumber).AdjustToContents()
        End Sub
    End Class

    ''' <summary>Index as Excel's XlBordersIndex: 7 left, 8 top, 9 bottom, 10 right, 11 inside vertical, 12 inside horizontal.</summary>
    Public Class Borders
        Private ReadOnly mRange As IXLRange

        Friend Sub New(ByVal lRange As IXLRange)
            mRange = lRange
        End Sub

        Default Public ReadOnly Property Item(ByVal Index As Integer) As Border
            Get
                Return New Border(mRange, Index)
            End Get
        End Property
    End Class

    Public Class Border
        Private ReadOnly mRange As IXLRange
        Private ReadOnly mIndex As Integer

        Friend Sub New(ByVal lRange As IXLRange, ByVal lIndex As Integer)
            mRange = lRange
            mIndex = lIndex
        End Sub

        ''' <summary>1 is Excel's xlContinuous, a thin line; any other value draws none.</summary>
        Public WriteOnly Property LineStyle As Integer
            Set(ByVal lValue As Integer)
                Dim lStyle As XLBorderStyleValues = If(lValue = 1, XLBorderStyleValues.Thin, XLBorderStyleValues.None)
                Dim lRows As Integer = mRange.RowCount, lCols As Integer = mRange.ColumnCount
                Select Case mIndex
                    Case 7 : mRange.FirstColumn.Style.Border.LeftBorder = lStyle
                    Case 8 : mRange.FirstRow.Style.Border.TopBorder = lStyle
                    Case 9 : mRange.LastRow.Style.Border.BottomBorder = lStyle
                    Case 10 : mRange.LastColumn.Style.Border.RightBorder = lStyle
                    Case 11 : If lCols > 1 Then mRange.Range(1, 1, lRows, lCols - 1).Style.Border.RightBorder = lStyle
                    Case 12 : If lRows > 1 Then mRange.Range(1, 1, lRows - 1, lCols).Style.Border.BottomBorder = lStyle
                End Select
            End Set
        End Property
    End Class

    Public Class Font
        Private ReadOnly mFont As IXLFont

        Friend Sub New(ByVal lFont As IXLFont)
            mFont = lFont
        End Sub

        Public WriteOnly Property Name As String
            Set(ByVal lValue As String)
                mFont.FontName = lValue
            End Set
        End Property

        ''' <summary>An RGB value as Excel keeps it: red in the low byte.</summary>
        Public WriteOnly Property Color As Integer
            Set(ByVal lValue As Integer)
                mFont.FontColor = XLColor.FromArgb(lValue And 255, (lValue >> 8) And 255, (lValue >> 16) And 255)
            End Set
        End Property

        Public WriteOnly Property Bold As Boolean
            Set(ByVal lValue As Boolean)
                mFont.Bold = lValue
            End Set
        End Property

        Public WriteOnly Property Size As Double
            Set(ByVal lValue As Double)
                mFont.FontSize = lValue
            End Set
        End Property
    End Class

    Public Class Interior
        Private ReadOnly mFill As IXLFill

        Friend Sub New(ByVal lFill As IXLFill)
            mFill = lFill
        End Sub

        ''' <summary>Excel's palette index n is the workbook's indexed colour n + 7.</summary>
        Public WriteOnly Property ColorIndex As Integer
            Set(ByVal lValue As Integer)
                mFill.BackgroundColor = XLColor.FromIndex(lValue + 7)
            End Set
        End Property
    End Class

    ''' <summary>Margins in points, as Excel takes them.</summary>
    Public Class PageSetup
        Private ReadOnly mSetup As IXLPageSetup

        Friend Sub New(ByVal lSetup As IXLPageSetup)
            mSetup = lSetup
        End Sub

        Public WriteOnly Property LeftMargin As Double
            Set(ByVal lValue As Double)
                mSetup.Margins.Left = lValue / 72
            End Set
        End Property

        Public WriteOnly Property RightMargin As Double
            Set(ByVal lValue As Double)
                mSetup.Margins.Right = lValue / 72
            End Set
        End Property

        Public WriteOnly Property TopMargin As Double
            Set(ByVal lValue As Double)
                mSetup.Margins.Top = lValue / 72
            End Set
        End Property

        Public WriteOnly Property BottomMargin As Double
            Set(ByVal lValue As Double)
                mSetup.Margins.Bottom = lValue / 72
            End Set
        End Property

        Public WriteOnly Property CenterHorizontally As Boolean
            Set(ByVal lValue As Boolean)
                mSetup.CenterHorizontally = lValue
            End Set
        End Property

        Public WriteOnly Property PaperSize As Integer
            Set(ByVal lValue As Integer)
                mSetup.PaperSize = CType(lValue, XLPaperSize)
            End Set
        End Property

        ''' <summary>2 is Excel's xlLandscape, any other value portrait.</summary>
        Public WriteOnly Property Orientation As Integer
            Set(ByVal lValue As Integer)
                mSetup.PageOrientation = If(lValue = 2, XLPageOrientation.Landscape, XLPageOrientation.Portrait)
            End Set
        End Property
    End Class

End Namespace
