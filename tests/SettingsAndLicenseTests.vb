' Runs Module1's settings and licence code against its own temporary folder. The constructor
' points the shared g_SetFold and g_Settings at the folder, and Dispose deletes it. Files are
' added one stage at a time to show which error code initialize reports at each stage. A helper
' signs a licence correctly but with a key made on the spot, so that any refusal comes from the
' key and not from the file's form.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Xml
Imports System.Xml
Imports Microsoft.Win32
Imports xCELLcolor

''' <summary>
''' The settings file user.dat and the licence checks of Module1, in a temporary settings folder.
''' </summary>
Public Class SettingsAndLicenseTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets a folder of its own under a
    ''' random name.
    ''' </summary>
    Private ReadOnly settingsFolder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New()
        Directory.CreateDirectory(settingsFolder)
        g_SetFold = settingsFolder
        ' These are Module1's shared fields, so tests in this assembly must not run in parallel; a
        ' known trial state makes the save and read-back comparison exact.
        g_Settings = New Dictionary(Of String, String) From {{"LicType", "Trial"}, {"TryCnt", "03"}, {"TransID", "NONE"}}
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(settingsFolder, True)
    End Sub

    ''' <summary>A purchased licence as the seller would sign it, but with a key made here.</summary>
    Private Function LicenseSignedByAnotherKey() As String
        ' Keeping whitespace keeps the vbLf text nodes, so the digest computed here still matches
        ' the file after it is saved and loaded again.
        Dim doc As New XmlDocument() With {.PreserveWhitespace = True}
        doc.LoadXml("<license>" & vbLf & "<LicenseType>Full</LicenseType>" & vbLf & "<ProductVersion>2</ProductVersion>" & vbLf &
                    "<TransactionID>" & myHasher("TID", False, "SHA256") & "</TransactionID>" & vbLf & "</license>")
        ' A fresh 2048-bit RSA key, so the signature is valid in itself but not made by the
        ' seller's key.
        Dim signer As New SignedXml(doc) With {.SigningKey = New RSACryptoServiceProvider(2048)}
        Dim reference As New Reference("")
        ' The enveloped transform leaves the Signature element out of its own digest, which lets
        ' it be appended inside the signed root element.
        reference.AddTransform(New XmlDsigEnvelopedSignatureTransform())
        signer.AddReference(reference)
        signer.ComputeSignature()
        doc.DocumentElement.AppendChild(doc.ImportNode(signer.GetXml(), True))

        Dim file As String = Path.Combine(settingsFolder, "purchased.xml")
        doc.Save(file)
        Return file
    End Function

    <Fact>
    Public Sub OnConnection_RegistersTheFunctionsThenDisconnectsWithoutSettings()
        Registry.ClassesRoot.CreateSubKey("Excel.Application\CurVer").SetValue("", "Excel.Application.16")
        ' Closes each message box (restart, [100]) as it opens.
        Dim closer As New Windows.Forms.Timer With {.Interval = 200}
        AddHandler closer.Tick, Sub() Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form)().ToList().ForEach(Sub(f) f.Close())
        closer.Start()
        Dim addIn As New connect
        addIn.OnConnection(New Microsoft.Office.Interop.Excel.Application(), Extensibility.ext_ConnectMode.ext_cm_Startup, "xCELLcolor.connect", New Object() {})
        closer.Stop()

        Dim options As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Office\16.0\Excel\Options")
        ' Excel loads add-ins listed in OPEN, OPEN1 and similar values under its Options key, so
        ' this expects the ProgID to have been registered there.
        Assert.Contains(options.GetValueNames(), Function(n) n.StartsWith("OPEN") AndAlso options.GetValue(n).ToString().Contains("xCELLcolor.connect"))
        ' With no settings file the add-in is expected to drop its Application reference again,
        ' that is, to disconnect.
        Assert.Null(GetType(connect).GetProperty("applicationObject", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(addIn))
    End Sub

    <Fact>
    Public Sub SettingsFile_ReadsBackWhatWasSaved()
        Dim userDat As String = Path.Combine(settingsFolder, "user.dat")
        saveSettingsFile(userDat)

        Dim read As Dictionary(Of String, String) = ReadSettingsFromFile(userDat)

        ' Saving adds this machine's ID, so it is checked apart from the other entries and then
        ' removed.
        Assert.Equal(generateMachineID(), read("MachineID"))
        read.Remove("MachineID")
        ' Sorted by key because dictionary order is not part of the comparison.
        Assert.Equal(g_Settings.OrderBy(Function(s) s.Key), read.OrderBy(Function(s) s.Key))
    End Sub

    <Fact>
    Public Sub Initialize_StopsAtTheFirstMissingOrRefusedFile()
        ' No user.dat gives [100]; user.dat alone gives [102]; a licence signed by the wrong key
        ' gives [104].
        Assert.Contains("[100]", Assert.Throws(Of ApplicationException)(Sub() initialize()).Message)

        saveSettingsFile(Path.Combine(settingsFolder, "user.dat"))
        Assert.Contains("[102]", Assert.Throws(Of ApplicationException)(Sub() initialize()).Message)

        File.Copy(LicenseSignedByAnotherKey(), Path.Combine(settingsFolder, "license.xml"))
        Assert.Contains("[104]", Assert.Throws(Of ApplicationException)(Sub() initialize()).Message)
    End Sub

    <Fact>
    Public Sub ChkLicenseFile_RefusesALicenseWithoutSignature()
        Dim file As String = Path.Combine(settingsFolder, "unsigned.xml")
        System.IO.File.WriteAllText(file, "<license>" & vbLf & "<LicenseType>Full</LicenseType>" & vbLf & "</license>")

        Assert.Contains("No Signature", Assert.Throws(Of CryptographicException)(Function() ChkLicenseFile(file)).Message)
    End Sub

    <Fact>
    Public Sub ActivateApp_RefusesALicenseSignedByAnotherKey()
        ' Assert.Throws matches the exact type, so ActivateApp must raise a plain Exception and
        ' not a subclass of it.
        Dim ex As Exception = Assert.Throws(Of Exception)(Sub() ActivateApp(LicenseSignedByAnotherKey()))

        Assert.Contains("[104]", ex.Message)
        ' A refused licence must not be copied into the settings folder.
        Assert.False(File.Exists(Path.Combine(settingsFolder, "license.xml")))
    End Sub

End Class
