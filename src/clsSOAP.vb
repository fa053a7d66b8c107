' Sends one file to a SOAP web service as an MTOM/XOP multipart HTTP POST. The envelope carries a
' WS-Security header with the caller's X.509 certificate as a BinarySecurityToken, an XML
' signature over the Body made with that certificate's key, and a Timestamp. aafWebserwisSendKrs
' does the work in a fixed order: it picks the service URL, builds and signs the envelope, sends a
' port-knock sequence, streams the envelope and file in parts, then reads the reply and turns each
' handled outcome into a <status> XML fragment that is returned Base64-encoded. Progress and
' errors reach the caller through the aae events. A BackgroundWorker keeps a wait form up while
' blnResponseWaitSemafor stays True, and aapAnuluj is the shared cancel flag.
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Xsl
Imports System.Text
Imports System.Security.Cryptography
Imports System.Deployment
Imports System.Net
Imports System.IO

Public Class clsSOAP

    ''' <summary>
    ''' Replaced by a new instance each time backgroundWorker_DoWork runs, so this initial instance
    ''' is only current until the first send.
    ''' </summary>
    Private WithEvents frmProgress As New frmSoapWysylkaProgress
    ''' <summary>
    ''' Runs backgroundWorker_DoWork, which keeps the wait form open while the synchronous
    ''' GetResponse call blocks the sending thread.
    ''' </summary>
    Private WithEvents backgroundWorker As New System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' True while a reply is awaited; the worker loop spins until this turns False, which happens
    ''' after the reply is read or at the start of any catch block.
    ''' </summary>
    Private blnResponseWaitSemafor As Boolean = True

    ''' <summary>
    ''' Cancel flag read through its backing field _aapAnuluj by the upload loop and by the
    ''' RequestCanceled handler, which copies it to the caller's blnAnuluj.
    ''' </summary>
    Friend Property aapAnuluj As Boolean = False

    ''' <summary>
    ''' Begin is raised just before the port knocks, Progress with 0 to 100 during the upload, and
    ''' Blad with a message plus a second hint text that may be empty; End can fire several times
    ''' per send.
    ''' </summary>
    Friend Event aaeSoapWysylkaBegin()
    Friend Event aaeSoapWysylkaProgress(ByVal intProgress As Integer)
    Friend Event aaeSoapWysylkaResponseWait()
    Friend Event aaeSoapWysylkaEnd()
    Friend Event aaeSoapWysylkaBlad(ByVal strBlad As String, strBladRed As String)

    ''' <summary>
    ''' Returns True only when the reply parses as XML and contains a status element, and strWynik
    ''' then holds that element's outer XML. On the other handled paths strWynik gets a built
    ''' &lt;status&gt; with intStatus and strStatusPl. The Finally block Base64-encodes strWynik as
    ''' UTF-8 in every case, so callers must decode it. strWynikZewn receives the raw reply only on
    ''' the normal response path.
    ''' </summary>
    Friend Function aafWebserwisSendKrs(ByVal strPlikSciezka As String, ByRef strWynik As String, ByRef strWynikZewn As String, ByVal cert As X509Certificates.X509Certificate2, ByRef blnAnuluj As Boolean, ByVal strFunkcja As String, ByVal strUslugaUrl As String) As Boolean
        aafWebserwisSendKrs = False

        ' URL precedence, lowest to highest: the application setting, then a non-blank
        ' strUslugaUrl, then the whole text of adres_uslugi.txt in the current directory if that
        ' file exists.
        Dim strKRSWebserwisUrl As String = modAplikacja.aapAplikacja.aapKrsWebserwisUrl
        Try
            ' A Nothing strUslugaUrl throws here; the catch shows a message box and the setting
            ' URL is kept.
            If strUslugaUrl.Trim.Length > 0 Then strKRSWebserwisUrl = strUslugaUrl
            If IO.File.Exists("adres_uslugi.txt") Then strKRSWebserwisUrl = IO.File.ReadAllText("adres_uslugi.txt")
        Catch ex As Exception
            MessageBox.Show("Wystąpił błąd wewnętrzny aplikacji (" + ex.Message + ")", "appRennenexSign", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        ' File length in bytes, declared outside the Try so that the 413 handler can report the
        ' size that was sent.
        Dim intBytes As Long = 0

        Try

            Dim strMultipartBound As String
            Dim strMultipartContentHead As String
            Dim strEnvelopeHead As String
            Dim strEnvelopeTail As String
            Dim strZalacznik As String
            Dim strPlikSha256 As String
            Dim strPlikCID As String
            Dim strEnvelopeXML As String

            Dim xmlED As XmlDocument
            Dim objReference As System.Security.Cryptography.Xml.Reference
            Dim objSignedXml As Microsoft.Xades.XadesSignedXml
            Dim objTransform As System.Security.Cryptography.Xml.XmlDsigExcC14NTransform
            Dim cspUpgraded As System.Security.Cryptography.RSACryptoServiceProvider
            Dim objKeyInfoNode As System.Security.Cryptography.Xml.KeyInfoNode
            Dim xmlBST, xmlRef As System.Xml.XmlElement
            Dim xmlBSTIdAttr, xmlBSTValueTypeAttr As XmlAttribute
            Dim objKeyInfo As System.Security.Cryptography.Xml.KeyInfo
            Dim xmlTS As System.Xml.XmlElement
            Dim xmlAttr As XmlAttribute
            Dim xmlEl, xmlExpires As System.Xml.XmlElement
            Dim dtmExpires As DateTime

            ' The boundary token is a GUID with its dashes removed, which gives 32 hex characters
            ' that are unlikely to occur in the envelope or the file.
            strMultipartBound = Guid.NewGuid.ToString
            strMultipartBound = strMultipartBound.Replace("-", "")


            ' Each delimiter line is "--" plus the boundary parameter "----=_"+token declared in
            ' ContentType below, hence the six dashes. The root part's Content-ID must match that
            ' header's start parameter.
            strMultipartContentHead = "------=_" & strMultipartBound & vbCrLf
            strMultipartContentHead &= "Content-Type: text/xml; charset=UTF-8" & vbCrLf
            strMultipartContentHead &= "Content-Transfer-Encoding: 8bit" & vbCrLf
            strMultipartContentHead &= "Content-ID: <rootpart@soap.example>" & vbCrLf & vbCrLf

            ' The BinarySecurityToken's wsu:Id and the Body's wsu:Id are fixed strings that the
            ' SecurityTokenReference and the signature Reference point to below, so changing one
            ' means changing its target too.
            strEnvelopeHead = "<soapenv:Envelope xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:ws=""http://ws.soap.example""><soapenv:Header><wsse:Security soapenv:mustUnderstand=""1"" xmlns:wsse=""http://docs.oasis-open.org/wss/oasis-wss-wssecurity-secext-1.1.xsd"" xmlns:wsu=""http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd""><wsse:BinarySecurityToken EncodingType=""http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-soap-message-security-1.0#Base64Binary"" ValueType=""http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-x509-token-profile-1.0#X509v3"" wsu:Id=""X509-e33c82ac-d037-483c-8a1b-5dd37cfcd664"">{{strCertyfikatBase64}}</wsse:BinarySecurityToken></wsse:Security></soapenv:Header><soapenv:Body wsu:Id=""id-184F55D6E6169A15E4148585602954632"" xmlns:wsu=""http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd""><ws:Operacja><strAplikacja>appRejestryNot-db</strAplikacja><strModul>rejWypisy</strModul><strFunkcja>{{aapFunkcja}}</strFunkcja><zalaczniki>"
            strEnvelopeHead = strEnvelopeHead.Replace("{{aapFunkcja}}", strFunkcja)

            strEnvelopeTail = "</zalaczniki></ws:Operacja></soapenv:Body></soapenv:Envelope>"

            ''Certyfikat
            strEnvelopeHead = strEnvelopeHead.Replace("{{strCertyfikatBase64}}", Convert.ToBase64String(cert.Export(X509Certificates.X509ContentType.Cert), Base64FormattingOptions.InsertLineBreaks))

            '' Załącznik
            strZalacznik = "<zalacznik><strNazwa>zalacznik.zip</strNazwa><strTrescSha256>{{aapPlikSha256}}</strTrescSha256><strTresc><inc:Include href=""cid:{{CID}}"" xmlns:inc=""http://www.w3.org/2004/08/xop/include""/></strTresc></zalacznik>"
            ' Gives the lowercase hex SHA-256 of the file, 64 characters. The file is read once
            ' here and again when it is streamed.
            strPlikSha256 = Me.aafSha256Wylicz(strPlikSciezka).ToLower
            strZalacznik = strZalacznik.Replace("{{aapPlikSha256}}", strPlikSha256)

            '' ContentID lokacja pliku
            strPlikCID = ""
            ' Builds a 16-digit decimal Content-ID from Rnd. The same value goes into the
            ' xop:Include href as cid: and into the file part's Content-ID header, which links the
            ' attachment to its place in the envelope.
            For i As Integer = 0 To 15
                strPlikCID = strPlikCID & CStr(CInt(Int(10 * Rnd())) + 0)
            Next
            strZalacznik = strZalacznik.Replace("{{CID}}", strPlikCID)

            strEnvelopeXML = strEnvelopeHead & strZalacznik & strEnvelopeTail

            'Otwórz xmla envelopa
            xmlED = New XmlDocument
            ' Whitespace is preserved so that the signed text matches the OuterXml sent later, and
            ' the line breaks inside the Base64 certificate stay intact.
            xmlED.PreserveWhitespace = True
            ' strFunkcja is inserted unescaped, so a value containing < or & makes LoadXml throw,
            ' and that ends in status -3003.
            xmlED.LoadXml(strEnvelopeXML)

            'dodaj algorytm RSAPKCS1SHA256SignatureDescription

            System.Security.Cryptography.CryptoConfig.AddAlgorithm(GetType(System.Deployment.Internal.CodeSigning.RSAPKCS1SHA256SignatureDescription), "http://www.w3.org/2001/04/xmldsig-more#rsa-sha256")
            ' One Reference, pointing at the Body by its wsu:Id, digested with SHA-256 after
            ' exclusive canonicalization.
            objReference = New System.Security.Cryptography.Xml.Reference

            ' SignedXml resolves the rsa-sha256 URI through CryptoConfig, which is why
            ' RSAPKCS1SHA256SignatureDescription is registered just before; without that,
            ' ComputeSignature cannot build the SHA-256 signature description.
            objSignedXml = New Microsoft.Xades.XadesSignedXml(xmlED)

            'Dodaj signature method
            objSignedXml.SignedInfo.SignatureMethod = "http://www.w3.org/2001/04/xmldsig-more#rsa-sha256"

            'Dodaj SignatureId
            objSignedXml.Signature.Id = "SignatureId"

            'tworzę signedInfo
            Dim signedInfoA As New System.Security.Cryptography.Xml.SignedInfo()

            'Dodaj CanonicalizationMethod
            objSignedXml.SignedInfo.CanonicalizationMethod = "http://www.w3.org/2001/10/xml-exc-c14n#"
            ' SignedInfo is canonicalized exclusively, with soapenv and ws treated inclusively so
            ' that their declarations on the Envelope count. The cast holds because setting the
            ' method URI above makes this object an XmlDsigExcC14NTransform.
            DirectCast(objSignedXml.SignedInfo.CanonicalizationMethodObject, System.Security.Cryptography.Xml.XmlDsigExcC14NTransform).InclusiveNamespacesPrefixList = "soapenv ws"

            'dodaj referencja id
            objReference.Uri = "#id-184F55D6E6169A15E4148585602954632"

            'Dodaj Digest Method
            objReference.DigestMethod = "http://www.w3.org/2001/04/xmlenc#sha256"

            'Dodaj transform
            objTransform = New System.Security.Cryptography.Xml.XmlDsigExcC14NTransform
            ' ws stays inclusive because ws:Operacja inside the Body uses a prefix that is
            ' declared on the Envelope, outside the referenced subtree.
            objTransform.InclusiveNamespacesPrefixList = "ws"
            objReference.AddTransform(objTransform)

            'dodaj referencję
            objSignedXml.AddReference(objReference)

            ' aafUpgradeCsp reopens the key under the AES-capable provider. If that throws,
            ' including when the private key is not an RSACryptoServiceProvider, the catch leaves
            ' Nothing and the certificate's own key signs instead.
            cspUpgraded = Nothing
            Try
                cspUpgraded = aafUpgradeCsp(cert.PrivateKey)
            Catch ex As Exception
            End Try
            If Not IsNothing(cspUpgraded) Then
                objSignedXml.SigningKey = cspUpgraded
            Else
                objSignedXml.SigningKey = cert.PrivateKey
            End If

            objKeyInfoNode = New System.Security.Cryptography.Xml.KeyInfoNode
            ' KeyInfo does not embed the certificate; it holds a SecurityTokenReference whose URI
            ' names the BinarySecurityToken already present in the header.
            xmlBST = xmlED.CreateElement("wsse", "SecurityTokenReference", "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd")
            xmlRef = xmlED.CreateElement("wsse:Reference", "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd")
            xmlBSTIdAttr = xmlED.CreateAttribute("URI")
            xmlBSTIdAttr.Value = "#X509-e33c82ac-d037-483c-8a1b-5dd37cfcd664"
            xmlRef.Attributes.Append(xmlBSTIdAttr)
            xmlBSTValueTypeAttr = xmlED.CreateAttribute("ValueType")
            xmlBSTValueTypeAttr.Value = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-x509-token-profile-1.0#X509v3"
            xmlRef.Attributes.Append(xmlBSTValueTypeAttr)
            xmlBST.AppendChild(xmlRef)
            objKeyInfoNode.Value = xmlBST

            objKeyInfo = New System.Security.Cryptography.Xml.KeyInfo
            objKeyInfo.AddClause(objKeyInfoNode)

            ' Finds the first element by its prefixed name as written in the template, so the
            ' header must keep the wsse prefix.
            Dim xmlSecurity As XmlNode = xmlED.GetElementsByTagName("wsse:Security")(0)

            objSignedXml.KeyInfo = objKeyInfo
            ' Signing happens before the Signature and Timestamp are inserted. The digest covers
            ' only the Body, and the Timestamp is not among the references.
            objSignedXml.ComputeSignature()

            'do xmlSecurity dodaj podpis

            objSignedXml.GetXml()
            ' The Signature element from GetXml is imported and appended to wsse:Security after
            ' the BinarySecurityToken; the Timestamp follows it.
            xmlSecurity.AppendChild(xmlED.ImportNode(objSignedXml.GetXml, True))

            'Timestamp
            xmlTS = xmlED.CreateElement("wsu:Timestamp", "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd")

            ' Dodaj Id
            xmlAttr = xmlED.CreateAttribute("wsu:Id")
            xmlAttr.Value = "TS-b9f7bb62-7635-4348-bb1f-b485f427aaac"
            xmlTS.Attributes.Append(xmlAttr)

            'Dodaj element Created
            xmlEl = xmlED.CreateElement("wsu:Created", "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd")
            ' Created is the current UTC time with milliseconds; T and Z are not format
            ' specifiers, so they appear literally.
            dtmExpires = DateTime.UtcNow
            xmlEl.InnerText = dtmExpires.ToString("yyyy-MM-ddTHH:mm:ss.fffZ")
            xmlTS.AppendChild(xmlED.ImportNode(xmlEl, True))

            'Dodaj element Expires
            xmlExpires = xmlED.CreateElement("wsu:Expires", "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd")
            ' Expires is Created plus 15 minutes.
            dtmExpires = dtmExpires.AddMinutes(15.0)
            xmlExpires.InnerText = dtmExpires.ToString("yyyy-MM-ddTHH:mm:ss.fffZ")
            xmlTS.AppendChild(xmlED.ImportNode(xmlExpires, True))

            'dodaj Timestamp do xmlSecurity
            xmlSecurity.AppendChild(xmlED.ImportNode(xmlTS, True))

            '' PORT KNOCKING

            RaiseEvent aaeSoapWysylkaBegin()

            Dim uri As New System.Uri(strKRSWebserwisUrl)
            Dim strHost As String = uri.Host

            ' Makes six connection attempts to a fixed host on fixed ports in this order. Each
            ' attempt is started asynchronously and followed by the 250 ms sleep in aafPortKnock,
            ' before any HTTP traffic.
            Me.aafPortKnock("service.example", 1631)
            Me.aafPortKnock("service.example", 56781)
            Me.aafPortKnock("service.example", 46421)
            Me.aafPortKnock("service.example", 22134)
            Me.aafPortKnock("service.example", 16273)
            Me.aafPortKnock("service.example", 32916)

            ' After this, the validation callback is set on ServicePointManager, so it applies to
            ' every HTTPS request in the process and not only this one.
            aafWait(250)

            ''Callback
            ServicePointManager.ServerCertificateValidationCallback = AddressOf aafServerRenneNexCertificateValidationCallback

            ''Request 
            Dim request As System.Net.HttpWebRequest = System.Net.WebRequest.Create(strKRSWebserwisUrl)

            ''Tresci
            strMultipartContentHead = strMultipartContentHead & xmlED.OuterXml
            ' The root part is its MIME headers plus the signed envelope's text, encoded as UTF-8
            ' to match its declared charset.
            Dim byteMultipartEnvelopeBody As Byte() = System.Text.Encoding.UTF8.GetBytes(strMultipartContentHead)

            Dim strMultipartFileHead As String = ""
            strMultipartFileHead &= "------=_" & strMultipartBound & vbCrLf
            strMultipartFileHead &= "Content-Type: application/octet-stream; name=""zalacznik.zip""" & vbCrLf
            strMultipartFileHead &= "Content-Transfer-Encoding:  binary" & vbCrLf
            strMultipartFileHead &= "Content-ID: <" & strPlikCID & ">" & vbCrLf
            strMultipartFileHead &= "Content-Disposition: attachment; name=""zalacznik.zip""; filename=""zalacznik.zip""" & vbCrLf & vbCrLf

            ' The file part's Content-ID carries the same digits as the cid: href in the envelope.
            Dim byteMultipartFileContentHead As Byte() = System.Text.Encoding.UTF8.GetBytes(strMultipartFileHead)
            ' The closing delimiter is the delimiter line plus a trailing "--".
            Dim byteMultipartBodyTail As Byte() = System.Text.Encoding.UTF8.GetBytes("------=_" & strMultipartBound & "--")

            ''POST
            request.Method = "POST"
            ' The boundary parameter is "----=_"+token; each delimiter in the body adds the two
            ' leading dashes that MIME requires.
            request.ContentType = "multipart/related; type=""application/xop+xml""; start=""<rootpart@soap.example>""; start-info=""text/xml""; boundary=""----=_" & strMultipartBound

            Dim info As New FileInfo(strPlikSciezka)
            intBytes = info.Length

            ' Example: a 250000-byte file with a 3000-byte root part, a 300-byte file header and a
            ' 40-byte tail gives 253340. This total must equal the bytes actually written, because
            ' with buffering off a different count makes the request fail.
            Dim contentLength As Long = byteMultipartEnvelopeBody.Length + byteMultipartFileContentHead.Length + info.Length + byteMultipartBodyTail.Length
            ' The 60-second timeout applies to GetRequestStream and GetResponse.
            request.Timeout = 60000
            request.ContentLength = contentLength


            request.ProtocolVersion = System.Net.HttpVersion.Version10
            ' With buffering off, the body goes out as it is written instead of being held in
            ' memory. That is why ContentLength must be set first, and HTTP/1.0 rules out chunked
            ' transfer.
            request.AllowWriteStreamBuffering = False

            Dim strmReqst As System.IO.Stream = request.GetRequestStream()

            ''Multiparts
            strmReqst.Write(byteMultipartEnvelopeBody, 0, byteMultipartEnvelopeBody.Length)
            strmReqst.Write(byteMultipartFileContentHead, 0, byteMultipartFileContentHead.Length)

            ''plik

            Dim intBufferSize As Integer = 100000
            Dim intPlikDlugosc As Int64 = info.Length

            ' Files up to 100000 bytes are written in one call, and larger files are streamed in
            ' chunks of 100000 bytes.
            If intPlikDlugosc <= intBufferSize Then
                strmReqst.Write(System.IO.File.ReadAllBytes(strPlikSciezka), 0, intPlikDlugosc)
                RaiseEvent aaeSoapWysylkaProgress(100)
            Else
                Dim blnPartRead As Boolean = True
                Dim intPartNr As Integer = 0
                Dim fsr As IO.FileStream = System.IO.File.OpenRead(strPlikSciezka)
                Dim intReadStart As Long = 0
                Dim byteBuffer(intBufferSize - 1) As Byte
                Dim intRead As Integer
                Dim dblExecutedPerc As Long
                Dim intExecutedBytes As Long
                Do While blnPartRead

                    ' Cancelling stops the loop only after the current pass, and the tail
                    ' delimiter is still written afterwards.
                    If _aapAnuluj = True Then
                        blnPartRead = False
                    End If

                    ' Trace for 250000 bytes: passes 0 to 2 read 100000, 100000 and 50000. On pass
                    ' 3, 300000 exceeds the length, intBufferSize becomes -50000, and the Else
                    ' below ends the loop. A length that is an exact multiple ends instead when
                    ' Read returns 0.
                    If intPartNr * intBufferSize > intPlikDlugosc Then
                        intBufferSize = intPlikDlugosc - (intPartNr * intBufferSize)
                    End If

                    If intBufferSize > 0 Then

                        ' intReadStart advances by the bytes actually read, so each Seek resumes
                        ' exactly where the last read stopped.
                        fsr.Seek(intReadStart, IO.SeekOrigin.Begin)
                        intRead = fsr.Read(byteBuffer, 0, intBufferSize)
                        intReadStart = intReadStart + intRead
                        intExecutedBytes = intPlikDlugosc - intReadStart

                        ' Exceptions from progress handlers are swallowed with a beep so the
                        ' upload continues; DoEvents lets the UI repaint during the synchronous
                        ' writes.
                        Try
                            dblExecutedPerc = Math.Round(intExecutedBytes / intPlikDlugosc * 100)
                            RaiseEvent aaeSoapWysylkaProgress(dblExecutedPerc)

                            Application.DoEvents()
                        Catch ex As Exception
                            Beep()
                        End Try


                        If intRead < byteBuffer.Length Then ReDim Preserve byteBuffer(intRead - 1) '' obcinamy byteBuffer jeżeli mamy mniej bajtów do odczytu niż mogliśmy odczytać. 

                        If intRead > 0 Then

                            ' After the trim above, the buffer length equals intRead, so only the
                            ' bytes read are sent.
                            strmReqst.Write(byteBuffer, 0, byteBuffer.Length)

                            strmReqst.Flush()
                            GC.Collect()

                            intPartNr += 1


                        Else
                            blnPartRead = False
                        End If

                    Else
                        blnPartRead = False
                    End If

                Loop

                ReDim byteBuffer(0)
                byteBuffer = Nothing

                fsr.Close()
                fsr.Dispose()
                fsr = Nothing
                GC.Collect()

            End If

            ''finish

            GC.Collect()
            ' Written after both paths, including after cancellation; Close finishes the request
            ' body.
            strmReqst.Write(byteMultipartBodyTail, 0, byteMultipartBodyTail.Length)
            strmReqst.Close()

            ' End fires here after the upload, again after the reply is handled, and once more in
            ' Finally.
            RaiseEvent aaeSoapWysylkaEnd()

            ' The flag is set True before the worker starts so that its loop does not exit at
            ' once. Starting a second send while the worker still runs makes RunWorkerAsync throw,
            ' which becomes status -3003.
            blnResponseWaitSemafor = True
            backgroundWorker.RunWorkerAsync()

            Dim strResponse As String = ""
            ' Blocks until the reply arrives or the timeout expires; non-success HTTP statuses
            ' arrive as a WebException handled below.
            Dim response As System.Net.WebResponse = request.GetResponse()
            Dim strCode As String = CType(response, System.Net.HttpWebResponse).StatusDescription
            Dim dataStream As System.IO.Stream = response.GetResponseStream()
            Dim reader As New System.IO.StreamReader(dataStream)
            strResponse = reader.ReadToEnd()
            reader.Close()
            dataStream.Close()
            response.Close()

            ' Ends the worker's wait loop, which hides the progress form.
            blnResponseWaitSemafor = False
            strWynikZewn = strResponse

            ' An empty body, a body that is not XML, and XML without a status element all end in
            ' the general catch as status -3003.
            If strResponse.Trim.Length > 0 Then
                Dim Xml As System.Xml.XmlDocument = New System.Xml.XmlDocument
                Try
                    Xml.LoadXml(strResponse)
                Catch ex As Exception

                    ' An unparseable reply is shown raw, saved only if the diagnostics folder
                    ' already exists, reported through aaeSoapWysylkaBlad, and then thrown. Blad
                    ' therefore fires a second time from the general catch.
                    MessageBox.Show(strResponse)

                    If IO.Directory.Exists("C:\test-apprejnetsign") Then
                        IO.File.WriteAllText("C:\test-apprejnetsign\response.txt", strResponse)
                    End If

                    Dim strExMsg As String = "Wystąpił błąd podczas nawiązywania połączenia z serwerem zdalnym. Serwer " + strKRSWebserwisUrl + " został zablokowany przez oprogramowanie antywirusowe, zaporę sieciową lub wystąpił problem z dostępem do internetu."
                    Dim strExMsgRedni As String = "W celu rozwiązania problemu skontaktuj się z osobą odpowiedzialną za obsługę informatyczną kancelarii."

                    RaiseEvent aaeSoapWysylkaBlad(strExMsg, strExMsgRedni)

                    Throw New Exception(strExMsg)

                End Try

                ' GetElementsByTagName matches the qualified name, so only an unprefixed status
                ' element counts, and the first one found is returned.
                If Xml.GetElementsByTagName("status").Count > 0 Then
                    Dim Nod As System.Xml.XmlNode = Xml.GetElementsByTagName("status")(0)
                    strWynik = Nod.OuterXml
                    aafWebserwisSendKrs = True
                Else
                    Throw New Exception("Odpowiedź z serwera " + strKRSWebserwisUrl + " jest niekompletna - brak elementu wsPowiadomienie." + vbCrLf + "Odpowiedź mogła zostać zablokowana przez oprogramowanie antywirusowe lub zaporę sieciową. Aby usunąć usterkę nalezy kontaktować się z administratorem sieci w Kancelarii.")
                End If

            Else
                Throw New Exception("Nie otrzymano danych zwrotnych z serwera " + strKRSWebserwisUrl + "." + vbCrLf + "Odpowiedź mogła zostać zablokowana przez oprogramowanie antywirusowe lub zaporę sieciową. Aby usunąć usterkę nalezy kontaktować się z administratorem sieci w Kancelarii.")
            End If

            Application.DoEvents()
            GC.Collect()

            RaiseEvent aaeSoapWysylkaEnd()

        Catch exWeb As System.Net.WebException

            blnResponseWaitSemafor = False
            ' RequestCanceled maps to -3002. Blad fires only when the cancel flag is not set;
            ' otherwise the flag is copied to blnAnuluj for the caller.
            If exWeb.Status = System.Net.WebExceptionStatus.RequestCanceled Then

                strWynik = "<status>"
                strWynik &= "<intStatus>" & -3002 & "</intStatus>"
                strWynik &= "<strStatusPl>" & "Żądanie zostało anulowane przez użytkownika lub oprogramowanie antywirusowe zainstalowane na komputerze lokalnym. Proszę się upewnić, czy aplikacja appRennenexSign nie jest blokowana przez filtry sieciowe i spróbować jeszcze raz." & "</strStatusPl>"
                strWynik &= "</status>"

                If _aapAnuluj = False Then
                    RaiseEvent aaeSoapWysylkaBlad("Żądanie zostało anulowane przez użytkownika", "")
                Else
                    blnAnuluj = _aapAnuluj
                End If

            ElseIf exWeb.Status = System.Net.WebExceptionStatus.ConnectFailure Then

                ' ConnectFailure maps to -3001, with a message that names the URL used.
                Dim strExMsg As String = "Wystąpił błąd podczas nawiązywania połączenia z serwerem zdalnym. Serwer " + strKRSWebserwisUrl + " został zablokowany przez oprogramowanie antywirusowe, zaporę sieciową lub wystąpił problem z dostępem do internetu."
                Dim strExMsgRedni As String = "W celu rozwiązania problemu skontaktuj się z osobą odpowiedzialną za obsługę informatyczną kancelarii."

                strWynik = "<status>"
                strWynik &= "<intStatus>" & -3001 & "</intStatus>"
                strWynik &= "<strStatusPl>" & strExMsg & "</strStatusPl>"
                strWynik &= "</status>"

                RaiseEvent aaeSoapWysylkaBlad(strExMsg, strExMsgRedni)

            ElseIf exWeb.Response IsNot Nothing AndAlso CType(exWeb.Response, System.Net.HttpWebResponse).StatusCode = HttpStatusCode.RequestEntityTooLarge Then '' 413 Request entity too large
                ' HTTP 413 maps to -3004. It reports the configured aapSoapRozmiarMax and the file
                ' size in intBytes, both passed through modTools.aafGetPlikRozmiar.
                Dim strRozmiar As String = modTools.aafGetPlikRozmiar(intBytes)

                Dim strExMsg As String = "Rozmiar wybranych plików przekracza dopuszczalny limit." + vbCrLf +
                                         "Limit wynosi: " + modTools.aafGetPlikRozmiar(modAplikacja.aapAplikacja.aapSoapRozmiarMax) + vbCrLf +
                                         "Rozmiar utworzonego pliku ASIC: " + strRozmiar + vbCrLf + vbCrLf +
                                         "Najczęstszą przyczyną tego błędu jest załączenie zeskanowanych dokumentów o wysokiej rozdzielczości. Proszę się upewnić, że treść wypisu/wyciągu jest tekstowym plikiem PDF, oraz sprawdzić czy istnieje możliwość zmniejszenia rozmiaru załączników."

                Dim intCode As Integer = -3004

                RaiseEvent aaeSoapWysylkaEnd()
                RaiseEvent aaeSoapWysylkaBlad(strExMsg, "")

                strWynik = "<status>"
                strWynik &= "<intStatus>" & intCode & "</intStatus>"
                strWynik &= "<strStatusPl>" & strExMsg & "</strStatusPl>"
                strWynik &= "</status>"

            Else

                ' For any other WebException, a status element in the error body is passed through
                ' as the result. Otherwise the result is -3001, or -1 with the exception message
                ' when there is no response at all.
                Dim strExMsg As String = ""
                Dim intCode As Integer = -1
                Dim strResponseBody As String = ""

                If Not IsNothing(exWeb.Response) Then

                    strResponseBody = New System.IO.StreamReader(exWeb.Response.GetResponseStream()).ReadToEnd()

                    Dim nodStatus As System.Xml.XmlNode = Nothing
                    Dim xmlRes As New System.Xml.XmlDocument
                    ' A body that is not XML leaves xmlRes empty, so it falls through to the -3001
                    ' case.
                    Try
                        xmlRes.LoadXml(strResponseBody)
                    Catch ex As Exception
                    End Try

                    If xmlRes.GetElementsByTagName("status").Count > 0 Then
                        nodStatus = xmlRes.GetElementsByTagName("status")(0)
                    End If

                    If Not IsNothing(nodStatus) Then
                        strWynik = nodStatus.OuterXml
                    Else
                        strExMsg = "Wystąpił błąd podczas nawiązywania połączenia z serwerem zdalnym. Serwer " + strKRSWebserwisUrl + " został zablokowany przez oprogramowanie antywirusowe, zaporę sieciową lub wystąpił problem z dostępem do internetu."
                        Dim strExMsgRedni As String = "W celu rozwiązania problemu skontaktuj się z osobą odpowiedzialną za obsługę informatyczną kancelarii."

                        intCode = -3001

                        RaiseEvent aaeSoapWysylkaEnd()
                        RaiseEvent aaeSoapWysylkaBlad(strExMsg, strExMsgRedni)

                        strWynik = "<status>"
                        strWynik &= "<intStatus>" & intCode & "</intStatus>"
                        strWynik &= "<strStatusPl>" & strExMsg & "</strStatusPl>"
                        strWynik &= "</status>"
                    End If


                Else
                    intCode = -1
                    strExMsg = exWeb.Message
                    strWynik = "<status>"
                    strWynik &= "<intStatus>" & intCode & "</intStatus>"
                    strWynik &= "<strStatusPl>" & strExMsg & "</strStatusPl>"
                    strWynik &= "</status>"
                    RaiseEvent aaeSoapWysylkaBlad(strExMsg, "")
                End If


            End If
        Catch ex As Exception

            ' Every other exception maps to -3003, including those thrown above for bad replies.
            ' The message is escaped so that characters such as < or & keep the fragment well
            ' formed.
            blnResponseWaitSemafor = False

            strWynik = "<status>"
            strWynik &= "<intStatus>" & -3003 & "</intStatus>"
            strWynik &= "<strStatusPl>" & System.Security.SecurityElement.Escape(ex.Message) & "</strStatusPl>"
            strWynik &= "</status>"
            RaiseEvent aaeSoapWysylkaBlad(ex.Message, "")

        Finally
            ' Runs on every path, so End fires and strWynik is returned Base64-encoded, including
            ' when it holds the server's own status element.
            RaiseEvent aaeSoapWysylkaEnd()
            ''kodowanie Wyniku    
            strWynik = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(strWynik))
        End Try

    End Function

#Region "Progress"

    ''' <summary>
    ''' Runs on the worker thread: it shows a topmost 350-pixel-high wait form and pumps messages
    ''' until blnResponseWaitSemafor turns False, then hides the form.
    ''' </summary>
    Private Sub backgroundWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles backgroundWorker.DoWork

        frmProgress = New frmSoapWysylkaProgress

        frmProgress.TopMost = True
        frmProgress.Height = 350
        frmProgress.Show()
        frmProgress.aafResponseWait()

        Do While blnResponseWaitSemafor
            Application.DoEvents()
        Loop
        frmProgress.Hide()

    End Sub

#End Region

#Region "Envelopes"


    ''' <summary>
    ''' Hashes the whole file with SHA-256 and returns 64 uppercase hex characters; the caller
    ''' lowercases them.
    ''' </summary>
    Private Function aafSha256Wylicz(ByVal strPlikSciezka As String) As String
        Dim fs As IO.FileStream = IO.File.OpenRead(strPlikSciezka)
        Dim hash As New SHA256Managed()
        Dim checksum As Byte() = hash.ComputeHash(fs)
        fs.Close()
        Return BitConverter.ToString(checksum).Replace("-", String.Empty)
    End Function

    'certyfikat.PrivateKey raz za razem przetwarzana jest za pomocą PROV_RSA_SIG zamiast   PROV_RSA_AES, co powoduje problemy z wywolaniami windows API dla szyfru AES256RSA
    'Metoda przetwarza kryptograficzne dostawcow uslug jesli ich type jest Microsoft AES Cryptographic Provider (24)
    Private Shared Function aafUpgradeCsp(ByVal privateKey As RSACryptoServiceProvider) As RSACryptoServiceProvider

        ' Reopens the same key container, by name, key number and store, under provider type 24
        ' with UseExistingKey. No new key is created, and a missing container throws, which the
        ' caller turns into a fallback to the original key.
        Dim ci As CspKeyContainerInfo = privateKey.CspKeyContainerInfo

        'Preprace and populate SP standard csp parameters object
        Dim csp As New CspParameters(24)
        csp.KeyContainerName = ci.KeyContainerName
        csp.KeyNumber = CType(ci.KeyNumber, Integer)

        'Possibly UseMachineKeyStore in next statement
        csp.Flags = CspProviderFlags.UseExistingKey

        ' A container kept in the machine store must be opened with UseMachineKeyStore; otherwise
        ' it is looked up in the user store.
        If ci.MachineKeyStore Then csp.Flags = csp.Flags Or CspProviderFlags.UseMachineKeyStore
        If ci.ProviderType = 24 Then csp.ProviderName = ci.ProviderName 'Only assign if uses AES provider

        'Return new RSACryptoServiceProvider that uses the Microsoft Enhanced RSA and AES Cryptographic Provider
        Return New RSACryptoServiceProvider(csp)

    End Function

    ''' <summary>
    ''' Accepts the server certificate only when the chain, name and availability checks all passed.
    ''' </summary>
    Private Function aafServerRenneNexCertificateValidationCallback(sender As Object, certificate As X509Certificates.X509Certificate,
                                                                 chain As X509Certificates.X509Chain, sslPolicyErrors As Security.SslPolicyErrors) As Boolean

        Return sslPolicyErrors = Security.SslPolicyErrors.None

    End Function


#End Region

#Region "Port knokcing"
    ''' <summary>
    ''' Starts a TCP connect without waiting for its result, then sleeps 250 ms. The outcome is
    ''' never checked and any exception is swallowed, so a refused port does not stop the send.
    ''' </summary>
    Friend Sub aafPortKnock(ByVal strIpAdres As String, ByVal intIpPort As Integer, Optional ByVal strKomunikat As String = "")

        Try


            If strKomunikat.Trim.Length = 0 Then strKomunikat = "PortKnocking"
            Application.DoEvents()

            Dim tcpPK As System.Net.Sockets.TcpClient = New System.Net.Sockets.TcpClient
            tcpPK.SendTimeout = 500
            tcpPK.BeginConnect(strIpAdres, intIpPort, AddressOf aafPortKnockingCallback, Nothing)
            System.Threading.Thread.Sleep(250)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Completion callback for BeginConnect; nothing is done when the connect attempt finishes.
    ''' </summary>
    Private Sub aafPortKnockingCallback()

    End Sub

#End Region

End Class
