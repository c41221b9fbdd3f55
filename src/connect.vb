#Region "###### Imports ######"

Imports System.Security.Cryptography
Imports System.Text
Imports Excel = Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Core
Imports Extensibility
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Imports System.IO


#End Region

#Region "###### Classes ######"

''' <summary>
''' Acts as both the COM add-in that Excel connects at startup and the automation add-in whose
''' public methods Excel offers as worksheet functions. OnConnection first adds an OPEN entry so
''' Excel loads the class as a function library. It then keeps the Excel.Application object, runs
''' the trial check and, through GetCustomUI, supplies the ribbon XML. The worksheet functions call
''' Volatile on that stored application object, so they rely on OnConnection having set it first.
''' They then walk every cell of the given range, comparing either the static fill or font Color,
''' or, for the conditional variants, the palette ColorIndex of each cell-value format condition
''' that getConditionalValue judges true. The shared COM register functions add the Programmable key
''' under the class's CLSID.
''' </summary>
<ComVisible(True), _
ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class connect
    Implements Extensibility.IDTExtensibility2, IRibbonExtensibility

    '###########################################################################################################################
#Region "Define Object Variables"

    ''' <summary>
    ''' Set in OnConnection and released in OnDisconnection; every worksheet function calls Volatile
    ''' on it, and RGBLongFromColorIndex reads the active workbook's palette through it.
    ''' </summary>
    Private WithEvents applicationObject As Excel.Application

    ''' <summary>
    ''' Holds the add-in object Excel passes to OnConnection; nothing else in this class reads it.
    ''' </summary>
    Private addInInstance As Object

    ''' <summary>
    ''' Filled by the FSStoolsInitialize callback with the ribbon Office hands over.
    ''' </summary>
    Private g_Ribbon As IRibbonUI

    ''' <summary>
    ''' Passed to every Volatile call so the functions recalculate on each calculation, because a
    ''' colour change alone does not trigger recalculation; it is never reassigned in this class.
    ''' </summary>
    Private bAppVolatile As Boolean = True

    ''' <summary>
    ''' Byte masks for an Excel colour value, which keeps red in the lowest byte, green in the
    ''' middle byte and blue in the third byte.
    ''' </summary>
    Private Const C_RGB_RED As Long = 255
    Private Const C_RGB_GREEN As Long = 65280
    Private Const C_RGB_BLUE As Long = 16711680
    ''' <summary>
    ''' Divisors used to shift a masked byte down to the 0 to 255 range, as integer division by 256
    ''' or 65536.
    ''' </summary>
    Private Const C_SHIFT_ONE_BYTE As Long = 256
    Private Const C_SHIFT_TWO_BYTES As Integer = 65536

#End Region
    '###########################################################################################################################

#Region "Connect: Triggers Events"

    ''' <summary>
    ''' Required by IDTExtensibility2; nothing needs doing when the add-in list changes.
    ''' </summary>
    Public Sub OnAddInsUpdate(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnAddInsUpdate
    End Sub
    ''' <summary>
    ''' Also reached from OnDisconnection when Excel is not itself shutting down.
    ''' </summary>
    Public Sub OnBeginShutdown(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnBeginShutdown

        On Error Resume Next

    End Sub
    ''' <summary>
    ''' Runs when Excel loads the add-in, either at startup or later through the add-ins dialog.
    ''' </summary>
    Public Sub OnConnection(ByVal Application As Object, ByVal ConnectMode As Extensibility.ext_ConnectMode, ByVal AddInInst As Object, ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnConnection

        'Store a reference to the application object.
        'Store the current instance of the addin in the addinInstance().

        '-----------Register the Automation Addin (for user defined functions.
        Try
            ' Tried before anything else and in its own Try, so a registry failure only shows a
            ' message and does not stop the rest of the connection.
            Call regAutomationAddin()

        Catch ex As Exception
            MsgBox("An error occured attempting to register the user defined functions.", vbCritical, "xCELLcolor")
        End Try

        Try
            ' Must be stored before any worksheet function runs, since each one calls Volatile on
            ' this object.
            applicationObject = CType(Application, Excel.Application)
            addInInstance = AddInInst

            initialize()

            ' The trial check runs only for this ProgID; when it returns False the sub exits early
            ' and OnStartupComplete is skipped.
            If AddInInst.ToString = "xCELLcolor.connect" Then
                If Not myLicChecker() Then Exit Sub
            End If

            ' When the add-in is loaded after Excel has started, Excel does not call
            ' OnStartupComplete, so it is called here by hand.
            If ConnectMode <> Extensibility.ext_ConnectMode.ext_cm_Startup Then Me.OnStartupComplete(custom)

        Catch ex As Exception
            ' Only exception messages carrying one of these two bracketed markers get a response;
            ' any other exception is swallowed and the add-in stays connected.
            If ex.Message.Contains("[1") Then
                MsgBox(ex.Message & vbCrLf & vbCrLf & "If the problem persists, please re-install the application.", MsgBoxStyle.Critical, "xCELLcolor")
                ' Messages with "[1" ask the user to reinstall and then disconnect the add-in.
                OnDisconnection(Extensibility.ext_DisconnectMode.ext_dm_UserClosed, custom)
            ElseIf ex.Message.Contains("[2") Then
                ' Messages with "[2" show the text, open Form1 modally and then disconnect.
                Dim dlgEntLic As New Form1
                MsgBox(ex.Message, MsgBoxStyle.OkOnly, "xCELLcolor")
                dlgEntLic.ShowDialog()
                OnDisconnection(Extensibility.ext_DisconnectMode.ext_dm_UserClosed, custom)
            End If
        End Try

    End Sub
    ''' <summary>
    ''' With On Error Resume Next, a failure to release the application object cannot stop the
    ''' disconnect.
    ''' </summary>
    Public Sub OnDisconnection(ByVal RemoveMode As Extensibility.ext_DisconnectMode, ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnDisconnection

        On Error Resume Next

        ' On host shutdown Excel has already called OnBeginShutdown itself; in every other mode it
        ' is called here so the same shutdown work runs once.
        If RemoveMode <> ext_DisconnectMode.ext_dm_HostShutdown Then Me.OnBeginShutdown(custom)

        ' Drops the COM reference to Excel so the process is not kept alive by this add-in.
        Runtime.InteropServices.Marshal.ReleaseComObject(applicationObject)
        applicationObject = Nothing

    End Sub
    Public Sub OnStartupComplete(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnStartupComplete
        On Error Resume Next
    End Sub

#End Region
    '###########################################################################################################################

#Region "Register Automation Addin"
    ''' <summary>
    ''' Adds an OPEN value under Excel's Options key so that Excel loads the class as an automation
    ''' add-in; the new entry takes effect only after Excel restarts.
    ''' </summary>
    Private Sub regAutomationAddin()
        Dim sMSversion As String = getExcelVersion()
        ' Keeps the text after the last dot and appends ".0"; for example "x.15" becomes "15.0",
        ' and a string with no dot is kept whole, since LastIndexOf returns -1 and -1 + 1 is 0.
        sMSversion = sMSversion.Substring(sMSversion.LastIndexOf(".") + 1) & ".0"

        Dim key As Microsoft.Win32.RegistryKey
        ' On 64-bit Windows, Excel reads the same HKCU path whether or not an InstallRoot key is
        ' found in the native HKLM view. CreateSubKey opens the key, or creates it when it is
        ' absent.
        If getOSarchitecture() = 64 Then
            key = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\" & sMSversion & "\Excel\InstallRoot", False)
            If key Is Nothing Then
                key = Registry.CurrentUser.CreateSubKey("SOFTWARE\Microsoft\Office\" & sMSversion & "\Excel\Options\", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Else
                key.Close()
                key = Registry.CurrentUser.CreateSubKey("SOFTWARE\Microsoft\Office\" & sMSversion & "\Excel\Options\", RegistryKeyPermissionCheck.ReadWriteSubTree)
            End If
        Else
            ' On 32-bit Windows the existing HKCU key is opened for writing rather than created.
            key = Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Office\" & sMSversion & "\Excel\Options\", RegistryKeyPermissionCheck.ReadWriteSubTree)
        End If

        ' Starts at -1 so that, after the loop, -1 means no OPEN value exists and any other number
        ' is the count of OPEN values minus one.
        Dim openNum As Integer = -1
        Dim valNames() As String = key.GetValueNames
        For Each valName As String In valNames
            If valName.StartsWith("OPEN") Then
                openNum += 1
                ' If any OPEN entry already loads this ProgID, the sub leaves without writing or
                ' asking for a restart.
                If key.GetValue(valName).contains("xCELLcolor.connect") Then
                    key.Close()
                    Exit Sub
                End If
            End If
        Next

        ' Excel numbers its entries OPEN, OPEN1, OPEN2 and so on; for example, with OPEN and OPEN1
        ' present openNum ends at 1 and the new value is written as OPEN2.
        If openNum = -1 Then
            key.SetValue("OPEN", "/A ""xCELLcolor.connect""", Microsoft.Win32.RegistryValueKind.String)
        ElseIf openNum >= 0 Then
            openNum += 1
            key.SetValue("OPEN" & openNum.ToString, "/A ""xCELLcolor.connect""", Microsoft.Win32.RegistryValueKind.String)
        End If
        key.Close()

        MsgBox("To complete installation you will need to restart Microsoft Office Excel.", MsgBoxStyle.OkOnly, "xCELLcolor: Please restart Excel")
    End Sub

    ''' <summary>
    ''' The installed Excel's version as Windows keeps it, such as "Excel.Application.16".
    ''' </summary>
    Private Function getExcelVersion() As String
        Return Registry.ClassesRoot.OpenSubKey("Excel.Application\CurVer").GetValue("")
    End Function

    Private Function getOSarchitecture() As Integer
        Return If(Environment.Is64BitOperatingSystem, 64, 32)
    End Function

    ''' <summary>
    ''' Only settings whose LicType is "Trial" are checked; any other licence type returns True at
    ''' once.
    ''' </summary>
    Private Function myLicChecker() As Boolean

        Dim g_LicDetails As Dictionary(Of String, String)

        ' g_Settings and g_SetFold are not declared in this class.
        If g_Settings.Item("LicType").Equals("Trial") Then
            'check if we've tried too many times
            If CInt(g_Settings.Item("TryCnt")) < CInt(g_Settings.Item("LicRestrict")) Then
                'We are good to go
                Try 'increment counter and save to file
                    ' Each successful start of a trial uses up one try, and the count is written
                    ' back before the add-in is allowed to run.
                    g_Settings.Item("TryCnt") += 1
                    ' Counts below 10 are stored with a leading zero, so an incremented count of 5
                    ' is saved as "05".
                    If CInt(g_Settings.Item("TryCnt")) < 10 Then
                        g_Settings("TryCnt") = "0" & g_Settings("TryCnt").ToString
                    End If

                    ' The settings are saved, read back and then joined with the trial limit from
                    ' license.xml, so g_Settings again holds a LicRestrict entry for the next
                    ' check.
                    saveSettingsFile(g_SetFold & "\user.dat")
                    g_Settings = ReadSettingsFromFile(g_SetFold & "\user.dat")
                    g_LicDetails = ChkLicenseFile(g_SetFold & "\license.xml")
                    If g_LicDetails("LicenseType").Equals("Trial") Then
                        g_Settings.Add("LicRestrict", g_LicDetails("TrialRestriction"))
                    End If

                Catch ex As Exception
                    ' Any failure while saving or reloading is reported as a corrupt settings
                    ' file, and the add-in is not allowed to run.
                    MsgBox("Your xCELLcolor settings file appears to be corrupt." & vbCrLf & vbCrLf & "Please re-install the application. [400]", MsgBoxStyle.Critical, "xCELLcolor")
                    Return False
                End Try

                Return True
            Else

                'Only allow a trial user a limited number of tries - then he needs to purchase if he likes it
                Dim dlgEntLic As New Form1
                ' Reached once TryCnt is no longer below LicRestrict; the user is shown the expiry
                ' message and Form1, and connection stops.
                MsgBox("Your xCELLcolor trial period has expired." & vbCrLf & vbCrLf & "Please purchase a license to continue use or uninstall the application. [202]", MsgBoxStyle.OkOnly, "xCELLcolor")
                dlgEntLic.ShowDialog()
                Return False
            End If

        End If

        Return True

    End Function

#End Region

#Region "User Defined Functions - Automation"

    ''' <summary>
    ''' Adds the value of each cell whose fill Color equals the fill Color of CellColorToMatch;
    ''' cells holding non-numeric values are skipped.
    ''' </summary>
    Public Function _SumByCellBackgroundColor(ByVal RangeToSum As Excel.Range, ByVal CellColorToMatch As Excel.Range) As Double
        Dim dblReturn As Double = 0
        applicationObject.Volatile(bAppVolatile)
        For Each rngValue As Excel.Range In RangeToSum.Cells
            ' And evaluates both sides. Text that IsNumeric accepts, such as "12", passes the test
            ' and is added through implicit conversion.
            If rngValue.Interior.Color = CellColorToMatch.Interior.Color And IsNumeric(rngValue.Value) Then
                dblReturn += rngValue.Value
            End If
        Next
        Return dblReturn

    End Function
    ''' <summary>
    ''' Counts every cell whose fill Color matches, blanks included, unlike the font count below,
    ''' which skips empty cells.
    ''' </summary>
    Public Function _CountByCellBackgroundColor(ByVal RangeToCount As Excel.Range, ByVal CellColorToMatch As Excel.Range) As Integer
        Dim dblReturn As Double = 0
        applicationObject.Volatile(bAppVolatile)
        For Each rngValue As Excel.Range In RangeToCount.Cells
            If rngValue.Interior.Color = CellColorToMatch.Interior.Color Then
                dblReturn += 1
            End If
        Next
        Return CInt(dblReturn)
    End Function

    Public Function _SumByCellFontColor(ByVal RangeToSum As Excel.Range, ByVal FontColorToMatch As Excel.Range) As Double
        Dim dblReturn As Double = 0
        applicationObject.Volatile(bAppVolatile)
        For Each rngValue As Excel.Range In RangeToSum.Cells
            If rngValue.Font.Color = FontColorToMatch.Font.Color And IsNumeric(rngValue.Value) Then
                dblReturn += rngValue.Value
            End If
        Next
        Return dblReturn
    End Function
    Public Function _CountByCellFontColor(ByVal RangeToCount As Excel.Range, ByVal FontColorToMatch As Excel.Range) As Integer
        Dim dblReturn As Double = 0
        applicationObject.Volatile(bAppVolatile)
        For Each rngValue As Excel.Range In RangeToCount.Cells
            ' Only non-empty cells are counted here; a blank cell with the right font colour adds
            ' nothing.
            If rngValue.Font.Color = FontColorToMatch.Font.Color And rngValue.Value IsNot Nothing Then
                dblReturn += 1
            End If
        Next
        Return CInt(dblReturn)
    End Function

#Region "CountUniqueDuplicate"
    ''' <summary>
    ''' Counts are keyed on each cell's displayed Text, so 1 shown as "1.0" and 1 shown as "1" are
    ''' different values, and the default comparer makes "a" and "A" different too.
    ''' </summary>
    Private Function CountUniqueDuplicate(ByVal RangeToCheck As Excel.Range, ByVal sType As String, ByVal bIgnoreBlanks As Boolean) As Integer

        '-------------------------------------------------------
        'FUNCTION:      CountUniqueDuplicate
        'DESCRIPTION:   This function Counts Unique, Duplicate, or Unique Duplicate Cells
        'PACKAGES:      none
        'PARAMETERS:    Range - RangeToCheck, String sType, Boolean bIgnoreBlanks
        'RETURNS:       Integer
        'VERSION:       1.0  JAN. 1, 2015
        '-------------------------------------------------------

        Dim rngCell As Excel.Range
        ' sType picks the result: "UNIQUE" for distinct values, "DUPLICATE" for all cells whose
        ' value repeats, "UNIQUEDUPLICATES" for the number of values that repeat; any other string
        ' gives -1.

        ' The cells are counted where they stand: a worksheet function may not reorder them, and
        ' the dictionary counts below give the same totals in any order.
        Dim iReturn As Integer
        Dim dDict As New Dictionary(Of String, Integer)

        Dim iBlankCount As Integer = 0
        For Each rngCell In RangeToCheck.Cells

            ' With bIgnoreBlanks set, empty-text cells are tallied apart and left out of the
            ' dictionary; otherwise the empty string is counted as one more value.
            Select Case bIgnoreBlanks
                Case True
                    If rngCell.Text.ToString.Length > 0 Then
                        If Not dDict.ContainsKey(rngCell.Text) Then
                            dDict.Add(rngCell.Text, 1)
                        Else
                            dDict.Item(rngCell.Text) = dDict.Item(rngCell.Text) + 1
                        End If
                    Else
                        iBlankCount += 1
                    End If

                Case Else
                    If Not dDict.ContainsKey(rngCell.Text) Then
                        dDict.Add(rngCell.Text, 1)
                    Else
                        dDict.Item(rngCell.Text) = dDict.Item(rngCell.Text) + 1
                    End If
            End Select

        Next

        ' iDuplicateCount is the number of distinct values that occur more than once;
        ' iDuplicateTotalCount is the number of cells that hold them.
        Dim iDuplicateCount As Integer = 0
        Dim iDuplicateTotalCount As Integer = 0
        Dim kvp As KeyValuePair(Of String, Integer)
        For Each kvp In dDict
            If kvp.Value > 1 Then
                iDuplicateCount += 1
                iDuplicateTotalCount += kvp.Value
            End If
        Next

        Select Case sType
            Case "UNIQUE"
                ' Cells minus blanks minus the surplus copies. For example, with A, A, B, C, C, C
                ' and one blank ignored, the totals are 7 - 1 - (5 - 2) = 3. Without ignoring
                ' blanks, the blank is its own value and the result is 4.
                iReturn = RangeToCheck.Cells.Count - iBlankCount - (iDuplicateTotalCount - iDuplicateCount)

            Case "DUPLICATE"
                ' For the same example this is 5, the two A cells plus the three C cells.
                iReturn = iDuplicateTotalCount

            Case "UNIQUEDUPLICATES"
                ' For the same example this is 2, since A and C repeat.
                iReturn = iDuplicateCount

            Case Else
                iReturn = -1

        End Select

        Return iReturn

    End Function

    ''' <summary>
    ''' Worksheet entry point for the "UNIQUE" count; blanks are counted as a value unless
    ''' IgnoreBlanks is True.
    ''' </summary>
    Public Function _CountUnique(ByVal RangeToCheck As Excel.Range, Optional ByVal IgnoreBlanks As Boolean = False) As Integer

        '-------------------------------------------------------
        'FUNCTION:      _CountUnique (user defined function)
        'DESCRIPTION:   This function calls CountUniqueDuplicate to count unique values in a range
        'PACKAGES:      none
        'PARAMETERS:    Range - RangeToCheck
        'RETURNS:       Integer
        'VERSION:       1.0 JAN. 1, 2015
        '-------------------------------------------------------

        Return CountUniqueDuplicate(RangeToCheck, "UNIQUE", IgnoreBlanks)

    End Function
    ''' <summary>
    ''' Worksheet entry point for the "DUPLICATE" count, the number of cells holding a repeated
    ''' value.
    ''' </summary>
    Public Function _CountDuplicates(ByVal RangeToCheck As Excel.Range, Optional ByVal IgnoreBlanks As Boolean = False) As Integer

        '-------------------------------------------------------
        'FUNCTION:      _CountDuplicates (user defined function)
        'DESCRIPTION:   This function calls CountUniqueDuplicate to count duplicate values in a range
        'PACKAGES:      none
        'PARAMETERS:    Range - RangeToCheck
        'RETURNS:       Integer
        'VERSION:       1.0 JAN. 1, 2015
        '-------------------------------------------------------

        Return CountUniqueDuplicate(RangeToCheck, "DUPLICATE", IgnoreBlanks)

    End Function
    ''' <summary>
    ''' Worksheet entry point for the "UNIQUEDUPLICATES" count, one per repeated value.
    ''' </summary>
    Public Function _CountUniqueDuplicated(ByVal RangeToCheck As Excel.Range, Optional ByVal IgnoreBlanks As Boolean = False) As Integer

        '-------------------------------------------------------
        'FUNCTION:      _CountUniqueDuplicated (user defined function)
        'DESCRIPTION:   This function calls CountUniqueDuplicate to count how many duplicate values exist in a given range, regardless of the number of times each value repeats
        'PACKAGES:      none
        'PARAMETERS:    Range - RangeToCheck
        'RETURNS:       Integer
        'VERSION:       1.0 JAN. 1, 2015
        '-------------------------------------------------------

        Return CountUniqueDuplicate(RangeToCheck, "UNIQUEDUPLICATES", IgnoreBlanks)

    End Function

#End Region

#Region "Conditional Formatting Sum By - Automation"
    ''' <summary>
    ''' Reports the fill colour that an active cell-value condition applies, as text; any exception
    ''' becomes "Error".
    ''' </summary>
    Public Function _GetConditionalCellBackgroundColor(ByVal ConditionalCell As Excel.Range) As String
        Try
            applicationObject.Volatile(bAppVolatile)

            Return getConditionalColorInfo(ConditionalCell, False)

        Catch ex As Exception
            Return "Error"

        End Try
    End Function
    ''' <summary>
    ''' Same as the fill version, but reads each condition's Font instead of its Interior.
    ''' </summary>
    Public Function _GetConditionalFontColor(ByVal ConditionalCell As Excel.Range) As String
        Try
            applicationObject.Volatile(bAppVolatile)

            Return getConditionalColorInfo(ConditionalCell, True)

        Catch ex As Exception
            Return "Error"

        End Try
    End Function
    ''' <summary>
    ''' Optional_CellColorIndex, when other than -1, replaces the ColorIndex taken from
    ''' CellColorToMatch, so a palette index can be given directly.
    ''' </summary>
    Public Function _SumByConditionalCellBackgroundColor(ByVal ConditionalRangeToSum As Excel.Range, ByVal CellColorToMatch As Excel.Range, Optional ByVal Optional_CellColorIndex As Integer = -1) As Double
        Try
            applicationObject.Volatile(bAppVolatile)

            Return SumByConditionalColor(ConditionalRangeToSum, CellColorToMatch, False, Optional_CellColorIndex)

        Catch ex As Exception
            Return CDbl("Error")

        End Try
    End Function
    Public Function _SumByConditionalFontColor(ByVal ConditionalRangeToSum As Excel.Range, ByVal FontColorToMatch As Excel.Range, Optional ByVal Optional_FontColorIndex As Integer = -1) As Double
        Try
            applicationObject.Volatile(bAppVolatile)

            Return SumByConditionalColor(ConditionalRangeToSum, FontColorToMatch, True, Optional_FontColorIndex)

        Catch ex As Exception
            Return CDbl("Error")

        End Try
    End Function

    ''' <summary>
    ''' The count comes back as a Double because CountByConditionalColor keeps its tally in a
    ''' Double.
    ''' </summary>
    Public Function _CountByConditionalCellBackgroundColor(ByVal ConditionalRangeToCount As Excel.Range, ByVal CellColorToMatch As Excel.Range, Optional ByVal Optional_CellColorIndex As Integer = -1) As Double
        Try
            applicationObject.Volatile(bAppVolatile)

            Return CountByConditionalColor(ConditionalRangeToCount, CellColorToMatch, False, Optional_CellColorIndex)

        Catch ex As Exception
            Return CDbl("Error")

        End Try
    End Function
    Public Function _CountByConditionalFontColor(ByVal ConditionalRangeToCount As Excel.Range, ByVal FontColorToMatch As Excel.Range, Optional ByVal Optional_FontColorIndex As Integer = -1) As Double
        Try
            applicationObject.Volatile(bAppVolatile)

            Return CountByConditionalColor(ConditionalRangeToCount, FontColorToMatch, True, Optional_FontColorIndex)

        Catch ex As Exception
            Return CDbl("Error")

        End Try
    End Function

    ''' <summary>
    ''' Only the palette ColorIndex is compared, never the RGB Color, and only colours coming from
    ''' format conditions count, not a cell's own fill or font.
    ''' </summary>
    Private Function SumByConditionalColor(ByVal ConditionalRangeToSum As Excel.Range, ByVal ColorToMatch As Excel.Range, ByVal bIsFont As Boolean, Optional ByVal iColorIndex As Integer = -1) As Double

        Try
            ' A condition whose Type is not xlCellValue is not evaluated and counts as not met.
            Dim bConditionalValue As Boolean = False
            Dim dValue As Double = 0

            For Each rngCell As Excel.Range In ConditionalRangeToSum.Cells

                ' A cell without format conditions adds nothing, whatever its own colour.
                If rngCell.FormatConditions.Count > 0 Then
                    For Each fmtCondition As Excel.FormatCondition In rngCell.FormatConditions
                        If fmtCondition.Type = Excel.XlFormatConditionType.xlCellValue Then
                            bConditionalValue = getConditionalValue(fmtCondition, rngCell)
                        Else
                            bConditionalValue = False
                        End If

                        If bConditionalValue Then
                            Select Case bIsFont
                                Case True
                                    ' Conditions that set no font ColorIndex are passed over.
                                    If Not fmtCondition.Font.ColorIndex Is Nothing Then
                                        ' The target index is read from the matching cell's own
                                        ' static font, not from any conditional format on it.
                                        Dim lClrIdx As Long = ColorToMatch.Font.ColorIndex
                                        If iColorIndex <> -1 Then lClrIdx = iColorIndex

                                        ' A cell whose value meets several matching conditions is
                                        ' added once for each of them.
                                        If fmtCondition.Font.ColorIndex = lClrIdx And IsNumeric(rngCell.Value) Then
                                            dValue += rngCell.Value
                                        End If
                                    End If

                                Case False
                                    If Not fmtCondition.Interior.ColorIndex Is Nothing Then
                                        Dim lClrIdx As Long = ColorToMatch.Interior.ColorIndex
                                        If iColorIndex <> -1 Then lClrIdx = iColorIndex

                                        If fmtCondition.Interior.ColorIndex = lClrIdx And IsNumeric(rngCell.Value) Then
                                            dValue += rngCell.Value
                                        End If
                                    End If
                            End Select

                        End If

                    Next
                End If
            Next

            Return dValue

        Catch ex As Exception
            ' Any exception, including a Formula1 that getConditionalValue cannot parse, goes on to
            ' the worksheet function, so the cell shows an error rather than a partial total or 0.
            Throw

        End Try

    End Function

    ''' <summary>
    ''' Follows the same matching rules as SumByConditionalColor, but adds 1 for each match; cells
    ''' with non-numeric values are not counted either.
    ''' </summary>
    Private Function CountByConditionalColor(ByVal ConditionalRangeToCount As Excel.Range, ByVal ColorToMatch As Excel.Range, ByVal bIsFont As Boolean, Optional ByVal iColorIndex As Integer = -1) As Double

        Try
            Dim bConditionalValue As Boolean = False
            Dim dValue As Double = 0

            For Each rngCell As Excel.Range In ConditionalRangeToCount.Cells
                If rngCell.FormatConditions.Count > 0 Then
                    For Each fmtCondition As Excel.FormatCondition In rngCell.FormatConditions
                        If fmtCondition.Type = Excel.XlFormatConditionType.xlCellValue Then
                            bConditionalValue = getConditionalValue(fmtCondition, rngCell)
                        Else
                            bConditionalValue = False
                        End If

                        If bConditionalValue Then
                            Select Case bIsFont
                                Case True
                                    If Not fmtCondition.Font.ColorIndex Is Nothing Then

                                        Dim lClrIdx As Long = ColorToMatch.Font.ColorIndex
                                        If iColorIndex <> -1 Then lClrIdx = iColorIndex

                                        If fmtCondition.Font.ColorIndex = lClrIdx And IsNumeric(rngCell.Value) Then
                                            dValue += 1
                                        End If
                                    End If

                                Case False
                                    If Not fmtCondition.Interior.ColorIndex Is Nothing Then
                                        Dim lClrIdx As Long = ColorToMatch.Interior.ColorIndex
                                        If iColorIndex <> -1 Then lClrIdx = iColorIndex

                                        If fmtCondition.Interior.ColorIndex = lClrIdx And IsNumeric(rngCell.Value) Then
                                            dValue += 1
                                        End If
                                    End If
                            End Select
                        End If

                    Next
                End If
            Next

            Return dValue

        Catch ex As Exception
            ' As with the sum, any failure goes on to the worksheet function.
            Throw

        End Try

    End Function
    ''' <summary>
    ''' The bound is taken from the text after the first "=" in the formula and converted with CDbl.
    ''' For example, "=5" gives 5, and "=2.5" gives 2.5.
    ''' </summary>
    Private Function getConditionalValue(ByVal oFC As Excel.FormatCondition, ByVal rng As Excel.Range) As Boolean

        '-------------------------------------------------------
        'FUNCTION:      getConditionalValue (Function)
        'DESCRIPTION:   This function evaluates a cell value format condition against a cell
        'PACKAGES:      None.
        'PARAMETERS:    Format Condition Object, Range
        'RETURNS:       Boolean - whether the condition is met
        'VERSION:       1.0 JAN. 1, 2015
        '-------------------------------------------------------

        Dim bValue As Boolean = False

        ' A formula with no "=" has no element 1 after Split, and a non-numeric bound such as a
        ' cell reference makes CDbl throw; both exceptions go back to the caller's Try.
        Dim sCondition1, sCondition2 As String
        sCondition1 = String.Empty
        sCondition2 = String.Empty

        Select Case oFC.Operator
            Case Excel.XlFormatConditionOperator.xlEqual
                sCondition1 = Split(oFC.Formula1, "=")(1)
                bValue = rng.Value = CDbl(sCondition1)

            Case Excel.XlFormatConditionOperator.xlNotEqual
                sCondition1 = Split(oFC.Formula1, "=")(1)
                bValue = rng.Value <> CDbl(sCondition1)

            Case Excel.XlFormatConditionOperator.xlGreater
                sCondition1 = Split(oFC.Formula1, "=")(1)
                bValue = rng.Value > CDbl(sCondition1)

            Case Excel.XlFormatConditionOperator.xlGreaterEqual
                sCondition1 = Split(oFC.Formula1, "=")(1)
                bValue = rng.Value >= CDbl(sCondition1)

            Case Excel.XlFormatConditionOperator.xlLess
                sCondition1 = Split(oFC.Formula1, "=")(1)
                bValue = rng.Value < CDbl(sCondition1)

            Case Excel.XlFormatConditionOperator.xlLessEqual
                sCondition1 = Split(oFC.Formula1, "=")(1)
                bValue = rng.Value <= CDbl(sCondition1)

            ' Between includes both bounds: with bounds 1 and 10, the values 1 and 10 both pass.
            Case Excel.XlFormatConditionOperator.xlBetween
                sCondition1 = Split(oFC.Formula1, "=")(1)
                sCondition2 = Split(oFC.Formula2, "=")(1)
                bValue = rng.Value >= CDbl(sCondition1) And rng.Value <= CDbl(sCondition2)

            ' Not-between is strict: with bounds 1 and 10, only values below 1 or above 10 pass.
            Case Excel.XlFormatConditionOperator.xlNotBetween
                sCondition1 = Split(oFC.Formula1, "=")(1)
                sCondition2 = Split(oFC.Formula2, "=")(1)
                bValue = rng.Value < CDbl(sCondition1) Or rng.Value > CDbl(sCondition2)

        End Select

        Return bValue

    End Function

    ''' <summary>
    ''' Walks every cell and condition and overwrites sReturn at each match, so the text for the
    ''' last matching condition of the last cell is returned, and an empty string when nothing
    ''' matches.
    ''' </summary>
    Private Function getConditionalColorInfo(ByVal ConditionalCell As Excel.Range, ByVal bIsFont As Boolean) As String
        'No need to Volatile here, call function is so Volatile, this function doesn't need to be

        '-------------------------------------------------------
        'FUNCTION:      getConditionalColorInfo (Function)
        'DESCRIPTION:   This function returns Font or Cell Fill information
        'PACKAGES:      None.
        'PARAMETERS:    Range, Boolean
        'RETURNS:       String
        'VERSION:       1.0 JAN. 1, 2015
        '-------------------------------------------------------

        Try
            Dim sReturn As String = String.Empty
            Dim bConditionalValue As Boolean = False

            For Each rngCell As Excel.Range In ConditionalCell.Cells
                If rngCell.FormatConditions.Count > 0 Then
                    For Each fmtCondition As Excel.FormatCondition In rngCell.FormatConditions
                        If fmtCondition.Type = Excel.XlFormatConditionType.xlCellValue Then
                            bConditionalValue = getConditionalValue(fmtCondition, rngCell)
                        Else
                            bConditionalValue = False
                        End If

                        If bConditionalValue Then

                            Select Case bIsFont
                                Case True
                                    If Not fmtCondition.Font.ColorIndex Is Nothing Then
                                        ' An index outside 1 to 56 becomes -1, whose bits are all
                                        ' set, so it is reported as (255, 255, 255).
                                        Dim lClrRGB() As Long = RGBComponentsFromRGBLong(RGBLongFromColorIndex(fmtCondition.Font.ColorIndex))
                                        ' The result reads like "Font RGB Color: (r, g, b)Color
                                        ' Index: (n)", with no separator between the two parts.
                                        sReturn = "Font RGB Color: " & "(" & lClrRGB(0) & ", " _
                                            & lClrRGB(1) & ", " & lClrRGB(2) & ")" _
                                            & "Color Index: " & "(" & fmtCondition.Font.ColorIndex & ")"
                                    End If

                                Case False
                                    If Not fmtCondition.Interior.ColorIndex Is Nothing Then
                                        Dim lClrRGB() As Long = RGBComponentsFromRGBLong(RGBLongFromColorIndex(fmtCondition.Interior.ColorIndex))
                                        sReturn = "Fill RGB Color: " & "(" & lClrRGB(0) & ", " _
                                            & lClrRGB(1) & ", " & lClrRGB(2) & ")" _
                                            & "Color Index: " & "(" & fmtCondition.Interior.ColorIndex & ")"

                                    End If

                            End Select

                        End If

                    Next
                End If

            Next

            Return sReturn

        Catch ex As Exception
            Return "Error " & ex.Message

        End Try


    End Function
#End Region

    ''' <summary>
    ''' For example, 16744512 (64 + 128 × 256 + 255 × 65536) gives red 64, green 32768 \ 256 = 128
    ''' and blue 16711680 \ 65536 = 255.
    ''' </summary>
    Private Function RGBComponentsFromRGBLong(ByVal RGBLong As Long) As Long()

        '-------------------------------------------------------
        'FUNCTION:      RGBComponentsFromRGBLong (Function)
        'DESCRIPTION:   This function gets the red, green and blue values of a long representation of an RGB color
        'PACKAGES:      Constant values: C_SHIFT_ONE_BYTE, C_SHIFT_TWO_BYTES, C_RGB_RED, C_RGB_GREEN, C_RGB_BLUE  
        'PARAMETERS:    Long, RGBLong,
        '               Long Array, RGB
        'RETURNS:       Long array representing RGB components
        'VERSION:       1.0 JAN. 1, 2015
        '-------------------------------------------------------

        ' Initialize the array to hold the RGB values
        Dim RGB(2) As Long

        ' mask out the red, green and blue values from RGBLong, then shift
        ' to the right to remove trailing zeros. Return the value to the
        ' RGB() array

        ' Extract and return the red component value
        RGB(0) = (RGBLong And C_RGB_RED)

        ' Extract and return the green component value
        RGB(1) = (RGBLong And C_RGB_GREEN) \ C_SHIFT_ONE_BYTE

        ' Extract and return the blue component value
        RGB(2) = (RGBLong And C_RGB_BLUE) \ C_SHIFT_TWO_BYTES

        ' Return the filled color array
        RGBComponentsFromRGBLong = RGB

    End Function

    ''' <summary>
    ''' Index 0 or below, or 57 and above, returns -1 without reading the palette.
    ''' </summary>
    Private Function RGBLongFromColorIndex(ByVal ColorIndex As Long) As Long

        '-------------------------------------------------------
        'FUNCTION:      RGBLongFromColorIndex (Function)
        'DESCRIPTION:   This function returns the RGB value of a workbook palette color index
        'PACKAGES:      None.
        'PARAMETERS:    Long, ColorIndex
        'RETURNS:       Long - RGB value, or -1 if the index is out of range
        'VERSION:       1.0 JAN. 1, 2015
        '-------------------------------------------------------

        If ColorIndex <= 0 Or ColorIndex >= 57 Then
            RGBLongFromColorIndex = (-1)
        Else
            ' Reads the palette of the active workbook, which may not be the workbook holding the
            ' cell being examined.
            RGBLongFromColorIndex = applicationObject.ActiveWorkbook.Colors(ColorIndex)
        End If

    End Function

#End Region

#Region "Register and Unregister a COM Visible Class for Automation"

    ''' <summary>
    ''' Runs during COM registration and adds the Programmable subkey that lets Excel list the class
    ''' as an automation add-in.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub RegisterFunction(ByVal type As Type)
        Microsoft.Win32.Registry.ClassesRoot.CreateSubKey(GetSubKeyName(type))
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub UnregisterFunction(ByVal type As Type)
        ' DeleteSubKey throws if the key is missing, so unregistering twice raises an error.
        Microsoft.Win32.Registry.ClassesRoot.DeleteSubKey(GetSubKeyName(type))
    End Sub

    ''' <summary>
    ''' Builds "CLSID\{GUID}\Programmable" with the GUID in upper case.
    ''' </summary>
    Private Shared Function GetSubKeyName(ByVal type As Type) As String
        Dim s As New System.Text.StringBuilder()
        s.Append("CLSID\{")
        s.Append(type.GUID.ToString().ToUpper())
        s.Append("}\Programmable")
        Return s.ToString()
    End Function


#End Region

#Region "Base Overrides"
    ''' <summary>
    ''' These overrides only forward to Object; ComVisible(False) keeps them off the AutoDual
    ''' interface, so they are not exposed to COM clients such as Excel.
    ''' </summary>
    <ComVisible(False)> _
    Public Overrides Function ToString() As String
        Return MyBase.ToString()
    End Function
    <ComVisible(False)> _
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Return MyBase.Equals(obj)
    End Function
    <ComVisible(False)> _
    Public Overrides Function GetHashCode() As Integer
        Return MyBase.GetHashCode()
    End Function
#End Region

#Region "RIBBON items"

    ''' <summary>
    ''' Office asks for the ribbon XML once per ribbon; the resource is returned only when Version
    ''' parses to 12 or more, for example "15.0" to 15. Otherwise, or after any exception, the
    ''' function returns Nothing and no ribbon is added.
    ''' </summary>
    Private Function GetCustomUI(ByVal RibbonID As String) As String Implements IRibbonExtensibility.GetCustomUI

        Try
            If CInt(applicationObject.Version) >= 12 Then
                GetCustomUI = My.Resources.ribbon
            End If

        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Called by Office with the loaded ribbon; it must stay Public so that Office can find it by
    ''' name.
    ''' </summary>
    Public Sub FSStoolsInitialize(ByVal ribbon As IRibbonUI)

        g_Ribbon = ribbon

    End Sub

    ''' <summary>
    ''' Ribbon button callback; ShowDialog opens Form1 modally, blocking Excel until the form
    ''' closes.
    ''' </summary>
    Public Sub myFormLauncher(ByVal control As IRibbonControl)

        Dim myForm As New Form1()

        myForm.ShowDialog()

    End Sub

#End Region

End Class

#End Region
