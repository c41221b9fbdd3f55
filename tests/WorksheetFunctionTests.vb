Imports System.Reflection
Imports Microsoft.Office.Interop.Excel
Imports xCELLcolor

' Module1's shared settings, the registry and the forms are shared by the whole run.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The worksheet functions on stand-in ranges. No licence passes here, so each test begins behind
''' the check: the stand-in Application is handed to connect through its private
''' applicationObject, as OnConnection would store it.
''' </summary>
Public Class WorksheetFunctionTests

    ''' <summary>
    ''' Excel colour values are red + green * 256 + blue * 65536, so 255 is pure red and 255 * 65536
    ''' = 16711680 is pure blue.
    ''' </summary>
    Private Const Red As Integer = 255
    Private Const Blue As Integer = 16711680

    Private Shared Function ConnectedAddIn() As connect
        Dim addIn As New connect
        GetType(connect).GetProperty("applicationObject", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(addIn, New Application())
        Return addIn
    End Function

    ''' <summary>
    ''' The default arguments match Range's own defaults of a white fill and a black font.
    ''' </summary>
    Private Shared Function Cell(ByVal value As Object, Optional ByVal fill As Integer = 16777215, Optional ByVal font As Integer = 0) As Range
        Dim r As New Range(value)
        r.Interior.Color = fill
        r.Font.Color = font
        Return r
    End Function

    ''' <summary>A cell with one cell-value condition that sets a fill and a font ColorIndex.</summary>
    Private Shared Function Conditional(ByVal value As Object, ByVal op As XlFormatConditionOperator, ByVal formula1 As String, Optional ByVal formula2 As String = Nothing) As Range
        Dim r As New Range(value)
        Dim condition As FormatCondition = r.FormatConditions.Add(XlFormatConditionType.xlCellValue, op, formula1, formula2)
        condition.Interior.ColorIndex = 6
        condition.Font.ColorIndex = 5
        Return r
    End Function

    <Fact>
    Public Sub SumAndCountByFillColour_AddNumericTextAndCountBlanks()
        Dim addIn As connect = ConnectedAddIn()
        Dim cells As New Range({Cell(1, Red), Cell(2, Red), Cell("3", Red), Cell("x", Red), Cell(Nothing, Red), Cell(50)})

        ' The red cells are 1, 2, "3", "x" and blank. A sum of 6 means numeric text counts and "x"
        ' adds nothing. A count of 5 means the blank and "x" cells count too, while 50 is skipped
        ' for its white fill.
        Assert.Equal(6.0, addIn._SumByCellBackgroundColor(cells, Cell(Nothing, Red)))
        Assert.Equal(5, addIn._CountByCellBackgroundColor(cells, Cell(Nothing, Red)))
    End Sub

    <Fact>
    Public Sub SumAndCountByFontColour_CountSkipsEmptyCells()
        Dim addIn As connect = ConnectedAddIn()
        Dim cells As New Range({Cell(4, font:=Blue), Cell(Nothing, font:=Blue), Cell(6.5, font:=Blue), Cell(10)})

        ' Blue 4 + 6.5 = 10.5, and the count of 2 leaves out the blank blue cell.
        Assert.Equal(10.5, addIn._SumByCellFontColor(cells, Cell(Nothing, font:=Blue)))
        Assert.Equal(2, addIn._CountByCellFontColor(cells, Cell(Nothing, font:=Blue)))
    End Sub

    <Fact>
    Public Sub UniqueAndDuplicateCounts_WithAndWithoutBlanks()
        Dim addIn As connect = ConnectedAddIn()
        Dim cells As New Range({Cell("C"), Cell("A"), Cell(Nothing), Cell("C"), Cell("B"), Cell("A"), Cell("C")})

        ' The values are C, A, blank, C, B, A, C. Skipping blanks leaves 3 distinct values (A, B
        ' and C); the default counts the blank as a fourth. Cells whose value repeats are C three
        ' times and A twice, giving 5, and the values that repeat are A and C, giving 2.
        Assert.Equal(3, addIn._CountUnique(cells, True))
        Assert.Equal(4, addIn._CountUnique(cells))
        Assert.Equal(5, addIn._CountDuplicates(cells))
        Assert.Equal(2, addIn._CountUniqueDuplicated(cells))
        ' The user's cells stay where they are.
        Assert.Equal({"C", "A", "", "C", "B", "A", "C"}, cells.Cast(Of Range)().Select(Function(c) c.Text))
    End Sub

    <Fact>
    Public Sub UniqueCount_IsKeyedOnDisplayedText()
        Dim shownWithDecimal As Range = Cell(1)
        shownWithDecimal.Text = "1.0"

        ' Both values are 1, but the displayed texts are "1" and "1.0", so a count of 2 shows the
        ' key is Text.
        Assert.Equal(2, ConnectedAddIn()._CountUnique(New Range({Cell(1), shownWithDecimal})))
    End Sub

    <Fact>
    Public Sub ConditionalColourReport_GivesPaletteColourAndIndex()
        Dim addIn As connect = ConnectedAddIn()
        Dim met As Range = Conditional(7, XlFormatConditionOperator.xlGreater, "=5")

        Assert.Equal("Fill RGB Color: (255, 255, 0)Color Index: (6)", addIn._GetConditionalCellBackgroundColor(met))
        Assert.Equal("Font RGB Color: (0, 0, 255)Color Index: (5)", addIn._GetConditionalFontColor(met))
        ' 3 is not greater than 5, so no condition is met and the result is empty.
        Assert.Equal("", addIn._GetConditionalFontColor(Conditional(3, XlFormatConditionOperator.xlGreater, "=5")))
    End Sub

    <Fact>
    Public Sub ConditionalColourReport_IndexOutsidePaletteReadsAsWhite()
        Dim met As Range = Conditional(7, XlFormatConditionOperator.xlEqual, "=7")
        ' 60 lies beyond the 56-entry palette.
        met.FormatConditions.Cast(Of FormatCondition)().Single().Interior.ColorIndex = 60

        Assert.Equal("Fill RGB Color: (255, 255, 255)Color Index: (60)", ConnectedAddIn()._GetConditionalCellBackgroundColor(met))
    End Sub

    <Fact>
    Public Sub SumAndCountByConditionalColour_BetweenIncludesBoundsNotBetweenExcludesThem()
        Dim addIn As connect = ConnectedAddIn()
        Dim between As New Range({Conditional(1, XlFormatConditionOperator.xlBetween, "=1", "=10"),
                                  Conditional(10, XlFormatConditionOperator.xlBetween, "=1", "=10"),
                                  Conditional(11, XlFormatConditionOperator.xlBetween, "=1", "=10"),
                                  Cell(5)})
        Dim yellowFill As Range = Cell(Nothing)
        yellowFill.Interior.ColorIndex = 6

        Assert.Equal(11.0, addIn._SumByConditionalCellBackgroundColor(between, yellowFill))
        ' Between 1 and 10 takes 1 and 10 but not 11, so the sum is 1 + 10 = 11 and the count is
        ' 2. The plain 5 has no condition, so it is not counted.
        Assert.Equal(2.0, addIn._CountByConditionalCellBackgroundColor(between, yellowFill))

        Dim notBetween As New Range({Conditional(1, XlFormatConditionOperator.xlNotBetween, "=1", "=10"),
                                     Conditional(10, XlFormatConditionOperator.xlNotBetween, "=1", "=10"),
                                     Conditional(11, XlFormatConditionOperator.xlNotBetween, "=1", "=10")})
        ' The font colour is given by its palette index instead of by a matching cell.
        Assert.Equal(11.0, addIn._SumByConditionalFontColor(notBetween, Cell(Nothing), 5))
        ' Only 11 lies outside 1 to 10, so both the sum and the single count come from that cell.
        Assert.Equal(1.0, addIn._CountByConditionalFontColor(notBetween, Cell(Nothing), 5))
    End Sub

    <Fact>
    Public Sub SumAndCountByConditionalColour_DecimalBoundsAndOnlyCellValueConditions()
        Dim addIn As connect = ConnectedAddIn()
        Dim expression As Range = Cell(100)
        expression.FormatConditions.Add(XlFormatConditionType.xlExpression, XlFormatConditionOperator.xlEqual, "=TRUE").Interior.ColorIndex = 6
        Dim cells As New Range({Conditional(5.2, XlFormatConditionOperator.xlGreater, "=5.4"),
                                Conditional(5.5, XlFormatConditionOperator.xlGreater, "=5.4"),
                                expression})

        ' 5.2 > 5.4 fails and 5.5 passes, so the result is 5.5. The index-6 fill on the
        ' xlExpression condition is ignored, so 100 is not counted.
        Assert.Equal(5.5, addIn._SumByConditionalCellBackgroundColor(cells, Cell(Nothing), 6))
        Assert.Equal(1.0, addIn._CountByConditionalCellBackgroundColor(cells, Cell(Nothing), 6))
    End Sub

    <Fact>
    Public Sub SumAndCountByConditionalColour_UnparsableFormulaIsAnError()
        Dim addIn As connect = ConnectedAddIn()
        Dim cells As New Range({Conditional(7, XlFormatConditionOperator.xlEqual, "=7"),
                                Conditional(8, XlFormatConditionOperator.xlEqual, "=A1")})

        ' "=A1" is a cell reference and not a number, so both functions are expected to fail
        ' instead of skipping the cell.
        Assert.ThrowsAny(Of Exception)(Function() addIn._SumByConditionalCellBackgroundColor(cells, Cell(Nothing), 6))
        Assert.ThrowsAny(Of Exception)(Function() addIn._CountByConditionalFontColor(cells, Cell(Nothing), 5))
    End Sub

    <Fact>
    Public Sub GetCustomUI_GivesTheRibbonFromExcel12On()
        Dim addIn As connect = ConnectedAddIn()
        Dim ribbon As Microsoft.Office.Core.IRibbonExtensibility = addIn

        Assert.Contains("onAction=""myFormLauncher""", ribbon.GetCustomUI("Microsoft.Excel.Workbook"))

        GetType(connect).GetProperty("applicationObject", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(addIn, New Application With {.Version = "11.0"})
        ' Version 11.0 is expected to get no custom ribbon.
        Assert.Null(ribbon.GetCustomUI("Microsoft.Excel.Workbook"))
    End Sub

    <Fact>
    Public Sub RegisterFunction_AddsAndUnregisterFunction_RemovesProgrammableKey()
        ' The key path is built from the class GUID, upper-cased and in braces.
        Dim keyName As String = "CLSID\{" & GetType(connect).GUID.ToString().ToUpper() & "}\Programmable"

        connect.RegisterFunction(GetType(connect))
        Assert.NotNull(Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(keyName))

        connect.UnregisterFunction(GetType(connect))
        Assert.Null(Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(keyName))
    End Sub

End Class
