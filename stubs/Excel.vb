' Stand-in for Excel's interop assembly (Microsoft.Office.Interop.Excel): Excel is a host program
' that is not rebuilt here. It keeps cells, their colours and their format conditions in memory,
' with only the members that the add-in calls and the constructors a host needs to lay out cells.
Namespace Microsoft.Office.Interop.Excel

    Public Enum XlFormatConditionType
        xlCellValue
        xlExpression
    End Enum

    Public Enum XlFormatConditionOperator
        xlBetween
        xlNotBetween
        xlEqual
        xlNotEqual
        xlGreater
        xlLess
        xlGreaterEqual
        xlLessEqual
    End Enum

    Public Class Application
        Public Property Version As String = "16.0"
        Public ReadOnly Property ActiveWorkbook As New Workbook

        ''' <summary>
        ''' Marks the calling worksheet function for recalculation; nothing is recalculated here.
        ''' </summary>
        Public Sub Volatile(Optional ByVal Volatile As Object = True)
        End Sub
    End Class

    Public Class Workbook
        ' The default 56-colour palette as &HRRGGBB; Colors gives it as Excel's colour value
        ' (red + green * 256 + blue * 65536).
        Private Shared ReadOnly palette() As Integer = {
            &H0, &HFFFFFF, &HFF0000, &HFF00, &HFF, &HFFFF00, &HFF00FF, &HFFFF,
            &H800000, &H8000, &H80, &H808000, &H800080, &H8080, &HC0C0C0, &H808080,
            &H9999FF, &H993366, &HFFFFCC, &HCCFFFF, &H660066, &HFF8080, &H66CC, &HCCCCFF,
            &H80, &HFF00FF, &HFFFF00, &HFFFF, &H800080, &H800000, &H8080, &HFF,
            &HCCFF, &HCCFFFF, &HCCFFCC, &HFFFF99, &H99CCFF, &HFF99CC, &HCC99FF, &HFFCC99,
            &H3366FF, &H33CCCC, &H99CC00, &HFFCC00, &HFF9900, &HFF6600, &H666699, &H969696,
            &H3366, &H339966, &H3300, &H333300, &H993300, &H993366, &H333399, &H333333}

        Public ReadOnly Property Colors(ByVal Index As Integer) As Integer
            Get
                Dim rgb As Integer = palette(Index - 1)
                Return (rgb >> 16) + (rgb And &HFF00) + ((rgb And &HFF) << 16)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A fill or a font colour. Color is Excel's colour value; ColorIndex is Nothing until set.
    ''' </summary>
    Public Class ColorFormat
        Public Property Color As Object
        Public Property ColorIndex As Object
    End Class

    Public Class Interior
        Inherits ColorFormat
    End Class

    Public Class Font
        Inherits ColorFormat
    End Class

    Public Class FormatCondition
        Public Property Type As XlFormatConditionType
        Public Property [Operator] As XlFormatConditionOperator
        Public Property Formula1 As String
        Public Property Formula2 As String
        Public ReadOnly Property Interior As New Interior
        Public ReadOnly Property Font As New Font
    End Class

    Public Class FormatConditions
        Implements IEnumerable

        Private ReadOnly conditions As New List(Of FormatCondition)

        Public Function Add(ByVal Type As XlFormatConditionType, ByVal [Operator] As XlFormatConditionOperator, ByVal Formula1 As String, Optional ByVal Formula2 As String = Nothing) As FormatCondition
            Dim condition As New FormatCondition With {.Type = Type, .Operator = [Operator], .Formula1 = Formula1, .Formula2 = Formula2}
            conditions.Add(condition)
            Return condition
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return conditions.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return conditions.GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' One cell, or a block of cells. Value, Text, Interior, Font and FormatConditions of a block
    ''' are those of its first cell, as in Excel; For Each gives each cell as a Range.
    ''' </summary>
    Public Class Range
        Implements IEnumerable

        Private ReadOnly members As New List(Of Range)
        Private cellValue As Object
        Private cellText As String
        Private ReadOnly cellInterior As New Interior With {.Color = 16777215}
        Private ReadOnly cellFont As New Font With {.Color = 0}
        Private ReadOnly cellFormatConditions As New FormatConditions

        ''' <summary>A blank cell.</summary>
        Public Sub New()
            members.Add(Me)
        End Sub

        Public Sub New(ByVal value As Object)
            Me.New()
            cellValue = value
        End Sub

        ''' <summary>A block of the given cells; a block among them brings its own cells.</summary>
        Public Sub New(ByVal cells As IEnumerable(Of Range))
            For Each cell As Range In cells
                members.AddRange(cell.members)
            Next
        End Sub

        Public ReadOnly Property Cells As Range
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return members.Count
            End Get
        End Property

        Public Property Value As Object
            Get
                Return members(0).cellValue
            End Get
            Set(ByVal value As Object)
                members(0).cellValue = value
                members(0).cellText = Nothing
            End Set
        End Property

        ''' <summary>
        ''' The value as displayed: the value's own text unless a displayed text was set, such as
        ''' "1.0" for 1; empty for a blank cell.
        ''' </summary>
        Public Property Text As String
            Get
                Return If(members(0).cellText, Convert.ToString(members(0).cellValue))
            End Get
            Set(ByVal value As String)
                members(0).cellText = value
            End Set
        End Property

        Public ReadOnly Property Interior As Interior
            Get
                Return members(0).cellInterior
            End Get
        End Property

        Public ReadOnly Property Font As Font
            Get
                Return members(0).cellFont
            End Get
        End Property

        Public ReadOnly Property FormatConditions As FormatConditions
            Get
                Return members(0).cellFormatConditions
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return members.GetEnumerator()
        End Function
    End Class

End Namespace
