Imports System.Collections.Generic
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Xml
Imports System.Xml
Imports System.Security
Imports System.IO
Imports System.Text


Module Module1
    ' Global definitions used by classes, modules, or forms
    Public Const g_sAppName As String = "xCELLcolor"    ' Product Name
    Public g_sCommonAppFldr As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
    Public g_AppFold As String = g_sCommonAppFldr & "\" & "PRIBEVIO" & "\" & g_sAppName
    Public g_SetFold As String = g_AppFold & "\" & "settings"
    ''' <summary>
    ''' Shared state for the module: filled from user.dat at startup, extended with derived keys,
    ''' and written back by saveSettingsFile.
    ''' </summary>
    Public g_Settings As New Dictionary(Of String, String)

    ''' <summary>
    ''' Runs the startup checks in order and stops at the first failure: read settings, require the
    ''' license, match the creation stamp, reconcile the license type, then apply the trial or paid
    ''' rules.
    ''' </summary>
    Sub initialize()

        Try
            Dim fFileInfo As New FileInfo(g_SetFold & "\user.dat")
            If (fFileInfo.Attributes And FileAttributes.ReadOnly) <> 0 Then
                Throw New ApplicationException("Your xCELLcolor settings file is missing or marked read only. " & vbCrLf & vbCrLf & _
                         "If it is read only, please remove this attribute to allow the application to function properly. [100]")
            End If

            ' Replaces g_Settings, so everything below sees the decrypted contents plus the
            ' MachineID added while reading.
            g_Settings = ReadSettingsFromFile(g_SetFold & "\user.dat")
            If Not File.Exists(g_SetFold & "\license.xml") Then
                Throw New ApplicationException("Unable to locate your license file (license.xml) in " & g_SetFold & ". [102]")
            End If


            Dim lLicense As Dictionary(Of String, String) = ChkLicenseFile(g_SetFold & "\license.xml")

            If lLicense("LicenseType").Equals("Trial") Then
                ' LicRestrict lives only in memory; saveSettingsFile removes it before writing.
                g_Settings.Add("LicRestrict", lLicense("TrialRestriction"))
            End If

            ' saveSettingsFile stores the file's creation time inside the encrypted content, so a
            ' user.dat whose creation time differs from that stamp, such as a replaced file, fails
            ' here.
            If g_Settings("FileCreateDate").ToString() <> File.GetCreationTime(g_SetFold & "\user.dat").ToString() Then
                Throw New ApplicationException("Your xCELLcolor settings file appears to be corrupt. [106]")
            End If

            ' Settings still at Trial with a non-trial license means a purchased license was just
            ' installed, so it is activated now; any other mismatch is an error.
            If Not lLicense("LicenseType").Equals(g_Settings("LicType")) Then
                If g_Settings("LicType").Equals("Trial") Then
                    ActivateApp(g_SetFold & "\license.xml")
                Else
                    Throw New ApplicationException("Error validating your license file. [107]")
                End If
            End If

            Select Case lLicense("LicenseType")
                Case "Trial"
                    ' Example: TryCnt 5 with TrialRestriction 5 gives [200]; a restriction of 0
                    ' blocks every count with [201].
                    If CInt(g_Settings("TryCnt")) >= CInt(lLicense("TrialRestriction")) Then
                        If CInt(lLicense("TrialRestriction")) > 0 Then
                            Throw New ApplicationException("Your xCELLcolor trial period has expired." & vbCrLf & vbCrLf & _
                                                           "Please purchase a license to continue use or uninstall the application. [200]")
                        Else
                            Throw New ApplicationException("Please purchase a license to continue use or uninstall the application. [201]")
                        End If
                    End If

                Case Else
                    ' The license holds a hash while user.dat keeps the plain ID, so the stored ID
                    ' goes through myHasher with SHA256 before comparing.
                    If Not lLicense("TransactionID").Equals(myHasher(g_Settings("TransID"), False, "SHA256")) Then
                        Throw New ApplicationException("Error validating your license file. [108]")
                    Else
                        ' The "false" marker means online registration had failed; it is retried
                        ' on every paid start and removed only after success. Attributes are reset
                        ' to Normal first because File.Delete fails on a read-only file.
                        If File.Exists(g_SetFold & "\false") Then
                            If webRegister(lLicense("TransactionID")) Then
                                File.SetAttributes(g_SetFold & "\false", FileAttributes.Normal)
                                File.Delete(g_SetFold & "\false")
                            End If
                        End If
                    End If

            End Select

        Catch ex As Exception
            ' Callers always receive an ApplicationException carrying only the inner message.
            Throw New ApplicationException(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Decrypts user.dat in the reverse order of saveSettingsFile: DPAPI machine scope, then
    ''' clsSymmetricEncr keyed by the machine ID, then ProtectedMemory, and parses the XML into a
    ''' dictionary.
    ''' </summary>
    Function ReadSettingsFromFile(ByVal sSetFile As String) As Dictionary(Of String, String)
        Dim sSetting As New Dictionary(Of String, String)

        Try

            If File.Exists(sSetFile) Then
                ' Added first so it serves as the decryption key and stays in the result for
                ' webRegister, which sends it during registration.
                sSetting.Add("MachineID", generateMachineID())
                Dim sKey As New SecureString
                For Each c As Char In sSetting("MachineID")
                    sKey.AppendChar(c)
                Next

                clsSymmetricEncr.AlgorithmName = "RIJNDAEL"
                clsSymmetricEncr.gSalt = "<SETTINGS_SALT>"

                'Get the decrypted data
                Dim memStream As MemoryStream = clsSymmetricEncr.DecyrptString2(ProtectedData.Unprotect(File.ReadAllBytes(sSetFile), Nothing, DataProtectionScope.LocalMachine), Nothing, sKey, Nothing, 0)

                ProtectedMemory.Unprotect(memStream.GetBuffer(), MemoryProtectionScope.SameLogon)

                ' Parse the XML and get the value of the settings
                Dim xmlDoc As New XmlDocument() With {.PreserveWhitespace = True, .XmlResolver = Nothing}
                ' Drops the first character, where the byte-order mark that XmlWriter writes for
                ' UTF-8 by default lands, before parsing.
                xmlDoc.LoadXml(Encoding.UTF8.GetString(memStream.ToArray).Remove(0, 1).Trim())

                ' Relies on Indent = True in saveSettingsFile placing each setting element on its
                ' own line.
                Dim lLicense() As String = xmlDoc.GetElementsByTagName("settings").Item(0).InnerXml.Trim().Split(Environment.NewLine)
                For Each item In lLicense
                    ' Cuts each "<Key>Value</Key>" line by position, assuming "<" comes first.
                    ' Example: "<TryCnt>3</TryCnt>" has ">" at 7 and "</" at 9, giving key
                    ' Substring(1, 6) "TryCnt" and value Substring(8, 1) "3". A repeated key makes
                    ' Add throw.
                    sSetting.Add(item.Trim().Substring(item.Trim().IndexOf("<") + 1, item.Trim().IndexOf(">") - 1), item.Trim().Substring(item.Trim().IndexOf(">") + 1, item.Trim().IndexOf("</") - item.Trim().IndexOf(">") - 1))
                Next

                memStream.Flush()
                memStream.Dispose()
            Else
                Throw New ApplicationException("Unable to read your xCELLcolor settings file. [101]")
            End If
            Return sSetting
        Catch ex As Exception
            ' Any failure, including decryption or parsing, surfaces as the same [101] message.
            Throw New ApplicationException("Unable to read your xCELLcolor settings file. [101]")
        End Try
    End Function

    ''' <summary>
    ''' Rewrites user.dat from g_Settings: XML is built in memory, protected with ProtectedMemory,
    ''' encrypted with the machine ID, wrapped with DPAPI and written over the file.
    ''' </summary>
    Sub saveSettingsFile(ByVal sSetFile As String)

        Try
            ' Creating the file first gives it a creation time to record in FileCreateDate, which
            ' initialize later compares.
            Using f As FileStream = File.Create(sSetFile)
            End Using

            g_Settings("FileCreateDate") = File.GetCreationTime(sSetFile).ToString()
            ' MachineID and LicRestrict are derived at load time and kept out of the file; this
            ' edits the shared g_Settings, so anything needing MachineID must run before this.
            If g_Settings.ContainsKey("MachineID") Then
                g_Settings.Remove("MachineID")
            End If

            If g_Settings.ContainsKey("LicRestrict") Then
                g_Settings.Remove("LicRestrict")
            End If

            clsSymmetricEncr.AlgorithmName = "RIJNDAEL"
            clsSymmetricEncr.gSalt = "<SETTINGS_SALT>"

            Dim memStream As New MemoryStream()
            Dim settings As New XmlWriterSettings() With {.Indent = True}
            Using writer As XmlWriter = XmlWriter.Create(memStream, settings)
                ' Begin writing the document
                writer.WriteStartDocument(True)
                ' Write the root element
                writer.WriteStartElement("root")
                ' Write the settings node
                writer.WriteStartElement("settings")
                ' Loop for attributes
                For Each item In g_Settings
                    ' Each key becomes an element name, so keys must be valid XML names.
                    writer.WriteStartElement(item.Key)
                    writer.WriteString(item.Value)
                    writer.WriteEndElement()
                Next
                ' End settings node
                writer.WriteEndElement()
                ' End root element
                writer.WriteEndElement()
                writer.WriteEndDocument()
                writer.Close()
            End Using
            Dim sKey As New SecureString
            For Each c As Char In generateMachineID()
                sKey.AppendChar(c)
            Next

            ' ProtectedMemory needs a length that is a multiple of 16, and GetBuffer returns the
            ' whole capacity. Example: capacity 250 gives 250/16 = 15.625, CInt 16, plus 1, so
            ' 272.
            memStream.Capacity = (CInt(memStream.Capacity / 16) + 1) * 16

            ProtectedMemory.Protect(memStream.GetBuffer(), MemoryProtectionScope.SameLogon)
            ' The bytes are encrypted while still memory-protected, so loading must unprotect
            ' after decrypting.
            Dim encryptedBytes() As Byte = clsSymmetricEncr.EncryptString2(memStream, Nothing, sKey, 0)

            memStream.Flush()
            memStream.Dispose()

            'extra DPAPI
            Dim extraEncryptedBytes() As Byte = ProtectedData.Protect(encryptedBytes, Nothing, DataProtectionScope.LocalMachine)
            ' The outer DPAPI layer uses LocalMachine scope, so only this computer can remove it.
            File.WriteAllBytes(sSetFile, extraEncryptedBytes)

        Catch ex As Exception
            ' Every failure reports the same [400] message; the file may already be emptied by the
            ' earlier Create.
            Throw New Exception("Your xCELLcolor settings file appears to be corrupt." & vbCrLf & vbCrLf & "Please re-install the application. [400]")
        End Try

    End Sub

    ''' <summary>
    ''' Turns a trial install into a paid one: validates the signed license, gets the Transaction
    ''' ID, checks it against the license hash, registers online, saves settings and installs
    ''' license.xml as read-only.
    ''' </summary>
    Sub ActivateApp(ByVal sLicFile As String)

        Try
            Dim screenInput As String = String.Empty
            Dim lLicense As Dictionary(Of String, String) = ChkLicenseFile(sLicFile)

            If lLicense("LicenseType").Equals("Trial") Then
                Throw New ApplicationException("You are attempting to activate with a Trial License. [600]")
            End If

            If Not lLicense("ProductVersion").Equals(System.Reflection.Assembly.GetExecutingAssembly.GetName().Version.Major.ToString) Then
                Throw New ApplicationException("This license file is for Version " & lLicense("ProductVersion").ToString & " of the software and cannot be used to activate Version " & System.Reflection.Assembly.GetExecutingAssembly.GetName().Version.Major.ToString & " of this product. [601]")
            End If

            ' A TID.txt in the settings folder supplies the ID without prompting and is deleted so
            ' it is used once.
            If File.Exists(g_SetFold & "\TID.txt") Then
                screenInput = File.ReadAllText(g_SetFold & "\TID.txt")
                File.Delete(g_SetFold & "\TID.txt")
            Else
                ' A cancelled InputBox returns an empty string, which fails the hash check below
                ' with [602].
                screenInput = InputBox("Please enter your 17 character Transaction ID." & vbCrLf & vbCrLf & _
                                        "(Note: You can cut and paste your Transaction ID from the confirmation email you received.)", _
                                        "xCELLcolor License Verification", "")
            End If

            ' Input is upper-cased and trimmed before hashing, so " abc " and "ABC" match the same
            ' license.
            If Not lLicense("TransactionID").Equals(myHasher(screenInput.ToUpper.Trim, False, "SHA256")) Then
                Throw New ApplicationException("The Transaction ID you entered does not match the License file. Please try again. [602]")
            End If

            g_Settings("LicType") = lLicense("LicenseType").ToString
            g_Settings("TransID") = screenInput.ToUpper.Trim

            ' Must run before saveSettingsFile, which removes MachineID from g_Settings. On
            ' failure a fresh "false" marker is left for initialize to retry.
            If Not webRegister(lLicense("TransactionID")) Then
                If File.Exists(g_SetFold & "\false") Then
                    File.Delete(g_SetFold & "\false")
                End If

                File.Create(g_SetFold & "\false").Dispose()
                File.SetAttributes(g_SetFold & "\false", FileAttributes.ReadOnly)
                File.SetAttributes(g_SetFold & "\false", FileAttributes.Hidden)
            End If

            saveSettingsFile(g_SetFold & "\user.dat")

            ' Clearing read-only first lets File.Copy overwrite the installed license; it is set
            ' back afterwards.
            File.SetAttributes(g_SetFold & "\license.xml", FileAttributes.Normal)
            File.Copy(sLicFile, g_SetFold & "\license.xml", True)
            File.SetAttributes(g_SetFold & "\license.xml", FileAttributes.ReadOnly)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Returns True only when the request call completes; a missing connection, cancelled proxy
    ''' login or any other failure gives False instead of an exception.
    ''' </summary>
    Private Function webRegister(ByVal sTransID As String) As Boolean
        Try
            If checkConnection() = False Then
                Throw New Exception("Network connection not found.")
            End If

            ' When present, the result is split on commas: the first part goes to frmProxyAuth,
            ' and a second part of "AUTHENTICATE" triggers the login prompt and is passed on to
            ' getWebRequest.
            Dim sProxyObj As String = checkProxyServer()
            Dim sArryProxy(1) As String
            Dim sUser As String = Nothing
            Dim sPass As String = Nothing

            If Not sProxyObj Is Nothing Then
                sArryProxy = sProxyObj.Split(",")
                If sArryProxy(1) = "AUTHENTICATE" Then
                    MsgBox("xCELLcolor needs to connect to the Internet to complete activation.", vbOKOnly, g_sAppName)
                    ' The form hands back either "user,password" or "CANCEL" in PassedText.
                    Dim NewMDI As New frmProxyAuth With {.PassedText = sArryProxy(0)}
                    NewMDI.ShowDialog()
                    Dim responseString() As String = NewMDI.PassedText.Split(",")
                    If responseString(0).Equals("CANCEL") Then
                        Throw New Exception("Proxy Credentials Cancelled.")
                    Else
                        sUser = responseString(0).ToString
                        sPass = responseString(1).ToString
                    End If
                End If
            End If
            ' Without a proxy, sUser, sPass and sArryProxy(1) stay Nothing. The machine ID is sent
            ' with its dashes removed.
            getWebRequest("http://activation.example/thankyou.html?MID=" & g_Settings("MachineID").Replace("-", "") & "&TID=" & sTransID, False, "GET", Nothing, "Mozilla/5.0 (compatible; MSIE 9.0; Windows NT 6.1; Trident/5.0)", sUser, sPass, sArryProxy(1))
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Verifies the license XML against the embedded public key and returns each child of the
    ''' license element as a name/value pair, parsed line by line like the settings file.
    ''' </summary>
    Function ChkLicenseFile(ByVal slicFile As String) As Dictionary(Of String, String)
        Try
            ' Load the public key used to verify the license signature.
            Dim Key As New System.Security.Cryptography.RSACryptoServiceProvider
            Dim PublicKeyXml As String = My.Resources.xCELLcolor2_pub

            Try
                Key.FromXmlString(PublicKeyXml)
            Catch ex As Exception
                Throw New CryptographicException("Unable to verify license file. [103]")
            End Try

            Dim xmlDoc As New System.Xml.XmlDocument() With {.PreserveWhitespace = True, .XmlResolver = Nothing}
            xmlDoc.Load(slicFile)

            If VerifyXmlSig(xmlDoc, Key) Then
                Dim lLicense As New Dictionary(Of String, String)
                For Each item As String In xmlDoc.GetElementsByTagName("license").Item(0).InnerXml.Trim.Split(Environment.NewLine)
                    lLicense.Add(item.Trim.Substring(item.Trim.IndexOf("<") + 1, item.Trim.IndexOf(">") - 1), item.Trim.Substring(item.Trim.IndexOf(">") + 1, item.Trim.IndexOf("</") - item.Trim.IndexOf(">") - 1))
                Next
                Return lLicense
            Else
                Throw New CryptographicException("Unable to verify license file. [104]")
            End If
        Catch ex As Exception
            ' Every failure, including a rejected signature, comes out as CryptographicException
            ' with the original message.
            Throw New CryptographicException(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Requires exactly one Signature element and checks it against the given RSA key; a tampered
    ''' document returns False rather than throwing.
    ''' </summary>
    Private Function VerifyXmlSig(ByVal Doc As XmlDocument, ByVal Algorithm As RSA) As Boolean
        'Used to verify that the XML is signed by us
        Dim Signature As XmlNodeList

        If Doc Is Nothing Then
            Throw New ArgumentException("Doc")
        End If
        If Algorithm Is Nothing Then
            Throw New ArgumentException("Key")
        End If

        Dim xmlSig As New SignedXml(Doc)
        Signature = Doc.GetElementsByTagName("Signature")

        If Signature.Count <= 0 Then
            Throw New CryptographicException("Verification failed: No Signature was found in the document.")
        End If
        If Signature.Count >= 2 Then
            Throw New CryptographicException("Verification failed: More than one signature was found for the document.")
        End If

        xmlSig.LoadXml(CType(Signature.Item(0), XmlElement))
        Return xmlSig.CheckSignature(Algorithm)
    End Function

    ''' <summary>
    ''' The text's hash by the named algorithm, such as "SHA256", as upper-case hexadecimal, or as
    ''' Base64 when bBase64 is set.
    ''' </summary>
    Function myHasher(ByVal sText As String, ByVal bBase64 As Boolean, ByVal sAlgorithm As String) As String
        Using oHash As HashAlgorithm = HashAlgorithm.Create(sAlgorithm)
            Dim bHash() As Byte = oHash.ComputeHash(Encoding.UTF8.GetBytes(sText))
            If bBase64 Then Return Convert.ToBase64String(bHash)
            Return BitConverter.ToString(bHash).Replace("-", "")
        End Using
    End Function

    ''' <summary>
    ''' This machine's ID, the same in every run and process on it: a hash of its name, operating
    ''' system and processor count, in dash-joined groups.
    ''' </summary>
    Function generateMachineID() As String
        Return New Guid(myHasher(Environment.MachineName & Environment.OSVersion.Platform.ToString & Environment.ProcessorCount, False, "SHA256").Substring(0, 32)).ToString.ToUpper
    End Function

    Private Function checkConnection() As Boolean
        Return System.Net.NetworkInformation.NetworkInterface.GetIsNetworkAvailable()
    End Function

    ''' <summary>
    ''' Nothing when the system's proxy does not stand between this machine and the activation
    ''' address; else "proxy address,AUTHENTICATE" when a request through it is answered 407, or
    ''' "proxy address,DEFAULT" for the default credentials.
    ''' </summary>
    Private Function checkProxyServer() As String
        Dim uActivation As New Uri("http://activation.example/")
        Dim oProxy As System.Net.IWebProxy = System.Net.WebRequest.GetSystemWebProxy()
        If oProxy.IsBypassed(uActivation) Then Return Nothing

        Dim sProxy As String = oProxy.GetProxy(uActivation).ToString
        Try
            Dim oRequest As System.Net.WebRequest = System.Net.WebRequest.Create(uActivation)
            oRequest.Proxy = oProxy
            oRequest.Method = "HEAD"
            oRequest.GetResponse().Close()
        Catch ex As System.Net.WebException
            Dim oResponse As System.Net.HttpWebResponse = TryCast(ex.Response, System.Net.HttpWebResponse)
            If oResponse IsNot Nothing AndAlso oResponse.StatusCode = System.Net.HttpStatusCode.ProxyAuthenticationRequired Then
                Return sProxy & ",AUTHENTICATE"
            End If
        End Try
        Return sProxy & ",DEFAULT"
    End Function

    ''' <summary>
    ''' Sends the request through the system's proxy and returns the response's text; sData, when
    ''' given, is sent as a form body. With sProxyMode AUTHENTICATE the proxy gets sUser and sPass,
    ''' with another mode the default credentials. A failure throws.
    ''' </summary>
    Private Function getWebRequest(ByVal sUrl As String, ByVal bKeepAlive As Boolean, ByVal sMethod As String, ByVal sData As String, ByVal sUserAgent As String, ByVal sUser As String, ByVal sPass As String, ByVal sProxyMode As String) As String
        Dim oRequest As System.Net.HttpWebRequest = System.Net.WebRequest.Create(sUrl)
        oRequest.KeepAlive = bKeepAlive
        oRequest.Method = sMethod
        oRequest.UserAgent = sUserAgent
        oRequest.Proxy = System.Net.WebRequest.GetSystemWebProxy()
        If sProxyMode = "AUTHENTICATE" Then
            oRequest.Proxy.Credentials = New System.Net.NetworkCredential(sUser, sPass)
        ElseIf sProxyMode IsNot Nothing Then
            oRequest.Proxy.Credentials = System.Net.CredentialCache.DefaultCredentials
        End If

        If sData IsNot Nothing Then
            Dim bData() As Byte = Encoding.UTF8.GetBytes(sData)
            oRequest.ContentType = "application/x-www-form-urlencoded"
            Using oStream As Stream = oRequest.GetRequestStream()
                oStream.Write(bData, 0, bData.Length)
            End Using
        End If

        Using oResponse As System.Net.WebResponse = oRequest.GetResponse()
            Using oReader As New StreamReader(oResponse.GetResponseStream())
                Return oReader.ReadToEnd()
            End Using
        End Using
    End Function
End Module
