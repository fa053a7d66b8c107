Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.Xml
Imports System.Xml
Imports Microsoft.Xades
Imports System.IO
Imports System.IO.Compression
Imports System.Deployment.Internal.CodeSigning
Imports System.Reflection
Imports System.Text
Imports Net.Pkcs11Interop.X509Store

''' <summary>
''' Modal form that lets the user pick a certificate and either sign data in one of the
''' enuPodpiszTryb formats or export the chosen certificate's subject fields. Each public entry
''' method fills _aapPodpisdane and then calls ShowDialog. The actual signing runs inside the main
''' button's click handler through aafPodpiszSzyfruj. The entry method then reads the outcome back
''' from the same structure.
''' </summary>
Public Class frmPodpis
    ''' <summary>
    ''' Decides what the main button does. Podpis runs signing through aafPodpiszSzyfruj.
    ''' CertyfikatDane collects the selected certificate's subject fields for
    ''' aafCertyfikatDanePobierz, and aafFrmLoad relabels the button for it.
    ''' </summary>
    Public Enum enuOknoTryb
        Podpis
        CertyfikatDane
    End Enum

    ''' <summary>
    ''' Output format, stored in _aapPodpisdane.intFormat and dispatched by the Select Case in
    ''' aafPodpiszSzyfruj. Pkcs7, XmlDSig and Xades_BES sign the text in strDaneWe. The two detached
    ''' values sign files in a folder. Xades_BES_eDowod signs with the key on an identity card read
    ''' through PKCS#11 rather than with a certificate from the Windows store.
    ''' </summary>
    Public Enum enuPodpiszTryb
        DsigDetached = 0
        XadesDetached = 1
        Pkcs7 = 2
        XmlDSig = 3
        Xades_BES = 4
        Xades_BES_eDowod = 5
    End Enum

    ''' <summary>
    ''' Result returned by the signing entry methods. Anuluj is also what the caller gets when the
    ''' dialog is closed by the cancel button, by Escape or by the three-minute timeout.
    ''' </summary>
    Public Enum enuWynik
        OK = 0
        Blad = 1
        Anuluj = 2
    End Enum

    ''' <summary>
    ''' Outcome of aafAsicWeryfikuj. Poprawny means some certificate in the signature's KeyInfo
    ''' verified it, and Niepoprawny means none did. BladWeryfikacji means the package could not be
    ''' decoded, unpacked or read, or had no signature file.
    ''' </summary>
    Friend Enum enuWynikWeryfikacji
        Poprawny = 0
        Niepoprawny = 1
        BladWeryfikacji = 2
    End Enum

    ''' <summary>
    ''' State shared between the entry method that opens the dialog and aafPodpiszSzyfruj, which
    ''' runs from the button click while the dialog is modal. The entry method writes the inputs
    ''' before ShowDialog and reads blnStatus, intWynik and the outputs after it returns.
    ''' </summary>
    Protected Structure typPodpisDane
        Dim intFormat As enuPodpiszTryb
        Dim intWynik As enuWynik
        ''' <summary>
        ''' Input text for the formats that sign text. It must be well-formed XML for every one of
        ''' them except Pkcs7, which signs its UTF-8 bytes as they are.
        ''' </summary>
        Dim strDaneWe As String
        ''' <summary>
        ''' Base64 of the UTF-8 result: the signed XML document, the encoded CMS message, or for
        ''' XadesDetached the detached signature XML on its own.
        ''' </summary>
        Dim strDaneWy As String
        Dim xnlPliki As XmlNodeList
        ''' <summary>
        ''' Folder whose files are signed by the detached formats. DsigDetached also writes META-INF
        ''' and a mimetype file into it and then zips the whole folder.
        ''' </summary>
        Dim strPlikiSciezka As String

        ''' <summary>
        ''' File names, relative to strPlikiSciezka, that XadesDetached turns into signature
        ''' references in list order.
        ''' </summary>
        Dim colPliki As ArrayList

        ''' <summary>
        ''' Temporary zip produced by DsigDetached, handed back to the caller together with
        ''' strFolderTempSciezka.
        ''' </summary>
        Dim strPlikZipSciezka As String
        Dim strFolderTempSciezka As String


        ''' <summary>
        ''' Set to True only at the end of a branch of aafPodpiszSzyfruj that produced its output.
        ''' The entry methods report OK only when it is set.
        ''' </summary>
        Dim blnStatus As Boolean
        ''' <summary>
        ''' Subject key identifier that narrows the certificate list in aafFillCert. An empty value
        ''' or Nothing lets every qualifying certificate through.
        ''' </summary>
        Dim strIDKluczaPodmiotu As String
    End Structure

    ''' <summary>
    ''' Delegate types whose signatures match the entry methods below, so a call arriving on a
    ''' worker thread can be re-issued on the UI thread through Me.Invoke.
    ''' </summary>
    Private Delegate Function aafPodpiszCallback(strTytul As String, strDaneWe As String, ByRef strDaneWy As String, strPodmiotID As String, intFormat As enuPodpiszTryb) As enuWynik
    Private Delegate Function aafPodpiszDetachedCallback(strTytul As String, xZalaczniki As XmlNodeList, ByRef strZipSciezka As String, ByRef strFolderTempSciezka As String, strPodmiotID As String) As enuWynik
    Private Delegate Function aafPodpiszDetachedMtomCallback(strTytul As String, strPlikiSciezka As String, ByRef strZipSciezka As String, ByRef strFolderTempSciezka As String, strPodmiotID As String) As enuWynik
    Private Delegate Function aafPodpiszDetachedXadesAsicCallback(strTytul As String, arPliki As ArrayList, strTempSciezka As String, strPodmiotID As String, ByRef strPlikXmlPodpis As String) As enuWynik
    Private Delegate Function aafPodpiszDowodOsobistyCallback(strTytul As String, strDaneWe As String, ByRef strDaneWy As String) As enuWynik

    Private aapOknoTryb As enuOknoTryb
    ''' <summary>
    ''' Base64 XML of the selected certificate's subject fields. It is set only when the main button
    ''' is clicked in CertyfikatDane mode and is read by aafCertyfikatDanePobierz.
    ''' </summary>
    Friend aapCertyfikatDane As String = ""
    ''' <summary>
    ''' A Windows Forms timer, so Tick runs on the UI thread. It is started in aafFrmShown and
    ''' stopped by the first click of the main button.
    ''' </summary>
    Private WithEvents aapTimerTimeout As New Timer
    Private _aapPodpisdane As typPodpisDane


    ''' <summary>
    ''' Writes a base64 ASiC package to a new folder under the temp path, unzips it, and checks the
    ''' first Signature element of META-INF\signatures.xml. Any failure is reported through aafBlad
    ''' and returned as BladWeryfikacji.
    ''' </summary>
    Friend Function aafAsicWeryfikuj(strPlikNazwa As String, strPlikDaneB64 As String) As enuWynikWeryfikacji
        Dim objWynik As enuWynikWeryfikacji

        ' This value stays the result unless the signature file is found and checked, so a package
        ' without META-INF\signatures.xml also returns BladWeryfikacji.
        objWynik = enuWynikWeryfikacji.BladWeryfikacji

        Try
            Dim strTempFolderSciezka As String = System.IO.Path.GetTempPath
            ' A new GUID names the working folder, so repeated or concurrent checks never share
            ' files and the whole folder can be deleted at the end.
            Dim strTempFolderNazwa As String = strTempFolderSciezka & IIf(Not strTempFolderSciezka.EndsWith("\"), "\", "") & Guid.NewGuid.ToString
            Dim strTempPlikNazwa As String = System.IO.Path.GetFullPath(strTempFolderNazwa & IIf(Not strTempFolderNazwa.EndsWith("\"), "\", "") & strPlikNazwa)
            Dim strTempFolderPelna As String = System.IO.Path.GetFullPath(strTempFolderNazwa)
            ' The trailing separator makes the prefix test below strict: a sibling folder whose
            ' name only begins with the same GUID text cannot pass it.
            If Not strTempFolderPelna.EndsWith(System.IO.Path.DirectorySeparatorChar) Then
                strTempFolderPelna &= System.IO.Path.DirectorySeparatorChar
            End If
            ' Resolving the combined path and requiring it to start inside the folder rejects
            ' names that climb out of it. For example "..\x.asice" resolves to the temp path
            ' itself and throws, and the outer catch turns that into BladWeryfikacji.
            If Not strTempPlikNazwa.StartsWith(strTempFolderPelna, StringComparison.OrdinalIgnoreCase) Then
                Throw New ArgumentException("Nieprawidłowa nazwa pliku: " & strPlikNazwa)
            End If
            Directory.CreateDirectory(strTempFolderNazwa)
            ' Invalid base64 throws a FormatException here, before the inner Try, so the outer
            ' catch handles it.
            Dim arBajty() As Byte = System.Convert.FromBase64String(strPlikDaneB64)
            File.WriteAllBytes(strTempPlikNazwa, arBajty)

            'PoczekajBD
            aapAplikacja.aafWait(500)

            Try
                If System.IO.File.Exists(strTempPlikNazwa) Then
                    ' Entries are extracted into a "tmp" subfolder, which keeps the uploaded
                    ' package file and its unpacked contents apart inside the GUID folder.
                    Dim strTempFolderNazwaTmp As String = strTempFolderNazwa & IIf(Not strTempFolderNazwa.EndsWith("\"), "\", "") & "tmp"
                    Directory.CreateDirectory(strTempFolderNazwaTmp)
                    ' ExtractToDirectory throws when the data is not a zip archive, and that also
                    ' ends as BladWeryfikacji.
                    ZipFile.ExtractToDirectory(strTempPlikNazwa, strTempFolderNazwaTmp)


                    'PoczekajBD
                    aapAplikacja.aafWait(500)

                    'CopyTmp
                    If System.IO.File.Exists(strTempFolderNazwaTmp & IIf(Not strTempFolderNazwaTmp.EndsWith("\"), "\", "") & "META-INF\signatures.xml") Then
                        ' The copy places the signature file in the extraction root, next to the
                        ' package's content files, and it is this copy that gets loaded below.
                        System.IO.File.Copy(strTempFolderNazwaTmp & IIf(Not strTempFolderNazwaTmp.EndsWith("\"), "\", "") & "META-INF\signatures.xml", strTempFolderNazwaTmp & IIf(Not strTempFolderNazwaTmp.EndsWith("\"), "\", "") & "signatures.xml")

                        'WeryfikujXMLSIg
                        Dim strTempFolderNazwaWeryfikujXML As String = strTempFolderNazwaTmp & IIf(Not strTempFolderNazwaTmp.EndsWith("\"), "\", "") & "signatures.xml"

                        ' Created without a document; LoadXml below supplies the Signature element
                        ' to check.
                        Dim SXML As New SignedXml

                        Dim xDokument As New XmlDocument
                        xDokument.Load(strTempFolderNazwaWeryfikujXML)

                        Dim PodpisXML As XmlNodeList
                        ' GetElementsByTagName matches the qualified name, so only an element
                        ' named exactly Signature, with no prefix, is found. When none is found,
                        ' PodpisXML(0) is Nothing, LoadXml throws, and the result is
                        ' BladWeryfikacji.
                        PodpisXML = xDokument.GetElementsByTagName("Signature")

                        ' Only the first match is verified; any further signatures in the same
                        ' file are not looked at.
                        SXML.LoadXml(CType(PodpisXML(0), XmlElement))

                        ' Checked against the certificate in KeyInfo, together with its key usage, validity and trusted chain
                        Dim bPodpisPoprawny As Boolean = False
                        ' Every X509 certificate carried in KeyInfo is tried, and one that passes
                        ' CheckSignature is enough for Poprawny. A KeyInfo with no X509 data
                        ' leaves the flag False and yields Niepoprawny.
                        For Each objDaneX509 As KeyInfoX509Data In SXML.KeyInfo.OfType(Of KeyInfoX509Data)()
                            For Each certPodpis As X509Certificate2 In objDaneX509.Certificates
                                If SXML.CheckSignature(certPodpis, False) Then bPodpisPoprawny = True
                            Next
                        Next

                        If bPodpisPoprawny Then
                            objWynik = enuWynikWeryfikacji.Poprawny
                        Else
                            objWynik = enuWynikWeryfikacji.Niepoprawny
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Passes the error on to the outer catch for reporting. The Finally block runs
                ' first and deletes the working folder in either case.
                Throw ex
            Finally
                'UsunTmpCatalog
                System.IO.Directory.Delete(strTempFolderNazwa, True)
            End Try
        Catch ex As Exception
            ' objWynik keeps whatever was assigned before the failure, which is BladWeryfikacji
            ' unless the check had already completed.
            aafBlad(ex, 0, Me.Name, "aafAsicWeryfikuj")
        End Try

        Return objWynik
    End Function


    ''' <summary>
    ''' Opens the dialog for DsigDetached signing and returns the zip path and folder path through
    ''' the ByRef parameters. A call made from another thread is first redirected to the UI thread.
    ''' </summary>
    Friend Function aafPodpiszDetached(strTytul As String, xZalaczniki As XmlNodeList, ByRef strPlikZipSciezka As String, ByRef strFolderTempSciezka As String, strPodmiotID As String) As enuWynik
        Try
            If Me.InvokeRequired Then
                'Cross-threaded operation
                Dim d As New aafPodpiszDetachedCallback(AddressOf aafPodpiszDetached)
                ' ByRef parameters cannot pass through Invoke directly. The values go into an
                ' object array, the delegate call writes the updated ByRef values back into that
                ' array, and slots 2 and 3 are copied out afterwards.
                Dim arArgumenty() As Object = {strTytul, xZalaczniki, strPlikZipSciezka, strFolderTempSciezka, strPodmiotID}
                Dim objWynikWatku As enuWynik = Me.Invoke(d, arArgumenty)
                strPlikZipSciezka = arArgumenty(2)
                strFolderTempSciezka = arArgumenty(3)
                Return objWynikWatku

            Else
                ' The mode must be set before ShowDialog because aafFrmLoad and cbtPodpisz_Click
                ' read it.
                aapOknoTryb = enuOknoTryb.Podpis
                lblNaglowek.Text = strTytul
                _aapPodpisdane.xnlPliki = xZalaczniki
                _aapPodpisdane.strIDKluczaPodmiotu = strPodmiotID

                ' Fixes the branch that aafPodpiszSzyfruj takes. On success that branch fills
                ' strPlikZipSciezka and strFolderTempSciezka, which are read below.
                _aapPodpisdane.intFormat = enuPodpiszTryb.DsigDetached

                ' Blocks until the dialog closes: OK after a successful signature, Cancel from the
                ' cancel button, Escape or the timeout.
                Dim objWynik As DialogResult = Me.ShowDialog

                If objWynik = Windows.Forms.DialogResult.Cancel Then
                    Return enuWynik.Anuluj
                Else
                    ' The paths are copied only on success, so after a failure the caller's
                    ' variables keep their previous values.
                    If _aapPodpisdane.blnStatus Then
                        strPlikZipSciezka = _aapPodpisdane.strPlikZipSciezka
                        strFolderTempSciezka = _aapPodpisdane.strFolderTempSciezka
                    End If
                End If

            End If


        Catch ex As Exception

        End Try

        ' Reached after the OK branch or after an exception caught above. The result is OK only
        ' when blnStatus is set.
        If _aapPodpisdane.blnStatus Then
            Return enuWynik.OK
        Else
            Return enuWynik.Anuluj
        End If
    End Function

    ''' <summary>
    ''' Entry for XadesDetached: signs the files named in arPliki inside strTempSciezka and returns
    ''' the detached signature XML, base64-encoded, in strPlikXmlPodpis.
    ''' </summary>
    Friend Function aafPodpiszDetachedXadesAsic(strTytul As String, arPliki As ArrayList, strTempSciezka As String, strPodmiotID As String, ByRef strPlikXmlPodpis As String) As enuWynik
        Try
            If Me.InvokeRequired Then
                'Cross-threaded operation
                Dim d As New aafPodpiszDetachedXadesAsicCallback(AddressOf aafPodpiszDetachedXadesAsic)
                Dim arArgumenty() As Object = {strTytul, arPliki, strTempSciezka, strPodmiotID, strPlikXmlPodpis}
                Dim objWynikWatku As enuWynik = Me.Invoke(d, arArgumenty)
                ' Only the ByRef output in slot 4 has to be copied back from the argument array.
                strPlikXmlPodpis = arArgumenty(4)
                Return objWynikWatku

            Else

                aapOknoTryb = enuOknoTryb.Podpis
                lblNaglowek.Text = strTytul
                _aapPodpisdane.strPlikiSciezka = strTempSciezka
                _aapPodpisdane.intFormat = enuPodpiszTryb.XadesDetached
                _aapPodpisdane.colPliki = arPliki
                _aapPodpisdane.strIDKluczaPodmiotu = strPodmiotID

                ' TopMost makes the dialog open in front of other windows; aafFrmShown clears it
                ' again once the form is visible.
                Me.TopMost = True

                Dim objWynik As DialogResult = Me.ShowDialog

                If objWynik = Windows.Forms.DialogResult.Cancel Then
                    Return enuWynik.Anuluj
                Else
                    If _aapPodpisdane.blnStatus Then
                        ' For XadesDetached, strDaneWy holds the base64 signature XML on its own,
                        ' not a signed document.
                        strPlikXmlPodpis = _aapPodpisdane.strDaneWy
                    End If
                End If

            End If
        Catch ex As Exception

        End Try

        If _aapPodpisdane.blnStatus Then
            Return enuWynik.OK
        Else
            Return enuWynik.Anuluj
        End If
    End Function

    ''' <summary>
    ''' Same flow as aafPodpiszDetached, except that the caller passes the folder to sign directly
    ''' and gets the packed zip and the folder path back.
    ''' </summary>
    Friend Function aafPodpiszDetachedMtom(strTytul As String, strPlikiSciezka As String, ByRef strPlikZipSciezka As String, ByRef strFolderTempSciezka As String, strPodmiotID As String) As enuWynik
        Try
            If Me.InvokeRequired Then
                'Cross-threaded operation
                Dim d As New aafPodpiszDetachedMtomCallback(AddressOf aafPodpiszDetachedMtom)
                Dim arArgumenty() As Object = {strTytul, strPlikiSciezka, strPlikZipSciezka, strFolderTempSciezka, strPodmiotID}
                Dim objWynikWatku As enuWynik = Me.Invoke(d, arArgumenty)
                strPlikZipSciezka = arArgumenty(2)
                strFolderTempSciezka = arArgumenty(3)
                Return objWynikWatku

            Else
                aapOknoTryb = enuOknoTryb.Podpis
                lblNaglowek.Text = strTytul
                _aapPodpisdane.strPlikiSciezka = strPlikiSciezka
                _aapPodpisdane.intFormat = enuPodpiszTryb.DsigDetached
                _aapPodpisdane.strIDKluczaPodmiotu = strPodmiotID

                Me.TopMost = True

                Dim objWynik As DialogResult = Me.ShowDialog

                If objWynik = Windows.Forms.DialogResult.Cancel Then
                    Return enuWynik.Anuluj
                Else
                    If _aapPodpisdane.blnStatus Then
                        strPlikZipSciezka = _aapPodpisdane.strPlikZipSciezka
                        strFolderTempSciezka = _aapPodpisdane.strFolderTempSciezka
                    End If
                End If

            End If


        Catch ex As Exception

        End Try

        If _aapPodpisdane.blnStatus Then
            Return enuWynik.OK
        Else
            Return enuWynik.Anuluj
        End If
    End Function


    ''' <summary>
    ''' General entry for the formats that sign text. strDaneWe goes in, the base64 result comes
    ''' back through strDaneWy, and the returned enuWynik says OK, Blad or Anuluj.
    ''' </summary>
    Friend Function aafPodpisz(strTytul As String, strDaneWe As String, ByRef strDaneWy As String, strPodmiotID As String, intFormat As enuPodpiszTryb) As enuWynik
        Try
            If Me.InvokeRequired Then
                'Cross-threaded operation
                Dim d As New aafPodpiszCallback(AddressOf aafPodpisz)
                ' Slot 2 carries strDaneWy, the only ByRef parameter, and is copied back after
                ' Invoke.
                Dim arArgumenty() As Object = {strTytul, strDaneWe, strDaneWy, strPodmiotID, intFormat}
                Dim objWynikWatku As enuWynik = Me.Invoke(d, arArgumenty)
                strDaneWy = arArgumenty(2)
                Return objWynikWatku

            Else
                aapOknoTryb = enuOknoTryb.Podpis
                ' The status and output are reset first, so a result left in the shared structure
                ' by an earlier dialog cannot leak into this one.
                _aapPodpisdane.blnStatus = False
                _aapPodpisdane.intFormat = intFormat
                _aapPodpisdane.strDaneWe = strDaneWe
                _aapPodpisdane.strDaneWy = ""
                _aapPodpisdane.strIDKluczaPodmiotu = strPodmiotID


                lblNaglowek.Text = strTytul
                Dim objWynik As DialogResult = Me.ShowDialog
                If objWynik = Windows.Forms.DialogResult.Cancel Then
                    Return enuWynik.Anuluj
                Else
                    If _aapPodpisdane.blnStatus Then
                        strDaneWy = _aapPodpisdane.strDaneWy
                        Return enuWynik.OK
                    Else
                        strDaneWy = ""
                        ' When signing failed, intWynik says why. If intWynik was left at OK,
                        ' which happens when a CryptographicException is only shown to the user or
                        ' the XmlDSig self-check fails, execution leaves the Select and the final
                        ' check returns Anuluj.
                        Select Case _aapPodpisdane.intWynik
                            Case enuWynik.Blad
                                Return enuWynik.Blad
                            Case enuWynik.Anuluj
                                Return enuWynik.Anuluj
                        End Select
                    End If
                End If
            End If


        Catch ex As Exception

        End Try

        If _aapPodpisdane.blnStatus Then
            Return enuWynik.OK
        Else
            Return enuWynik.Anuluj
        End If
    End Function


    ''' <summary>
    ''' Entry for Xades_BES_eDowod. It sets the dialog up for an identity card in a PKCS#11 reader
    ''' instead of the certificate list, then signs strDaneWe with the card's key.
    ''' </summary>
    Friend Function aafPodpiszDowodOsobisty(strTytul As String, strDaneWe As String, ByRef strDaneWy As String) As enuWynik
        Try
            If Me.InvokeRequired Then
                'Cross-threaded operation
                Dim d As New aafPodpiszDowodOsobistyCallback(AddressOf aafPodpiszDowodOsobisty)
                Dim arArgumenty() As Object = {strTytul, strDaneWe, strDaneWy}
                Dim objWynikWatku As enuWynik = Me.Invoke(d, arArgumenty)
                strDaneWy = arArgumenty(2)
                Return objWynikWatku

            Else
                aapOknoTryb = enuOknoTryb.Podpis

                _aapPodpisdane.blnStatus = False
                _aapPodpisdane.intFormat = enuPodpiszTryb.Xades_BES_eDowod
                _aapPodpisdane.strDaneWe = strDaneWe
                _aapPodpisdane.strDaneWy = ""

                lblNaglowek.Text = strTytul

                ' The Windows certificate list and its controls are hidden because this format
                ' takes its certificate from the card.
                Me.lsvCertyfikaty.Visible = False
                Me.chkWazne.Visible = False
                Me.cbtCertyfikatSzczegoly.Visible = False

                Dim _64Bit As Boolean = Environment.Is64BitOperatingSystem
                ' The reader driver path is chosen from the operating system's bitness. When the
                ' file is absent, the dialog shows only the missing-driver panel.
                Dim strNazwaPliku = "C:\Program Files\PWPW\e-dowod\64\e-dowod-pkcs11-64.dll"
                If Not _64Bit Then
                    strNazwaPliku = "C:\Program Files\PWPW\e-dowod\32\e-dowod-pkcs11-32.dll"
                End If

                If File.Exists(strNazwaPliku) = False Then
                    Me.pnlPodpisOsobistyBrakSterownika.Parent = Me
                    Me.pnlPodpisOsobistyBrakSterownika.Visible = True
                    Me.pnlPodpisOsobistyBrakSterownika.Dock = DockStyle.Fill

                    ' With the sign button disabled the user can only cancel, so this path returns
                    ' Anuluj.
                    Me.cbtPodpisz.Enabled = False
                Else
                    ' The store is opened here only to read the description of the slot at index 2
                    ' and is disposed immediately. If fewer than three slots exist, Slots(2)
                    ' throws and the catch below returns Blad.
                    Dim pkcs11Store As Pkcs11X509Store = New Pkcs11X509Store(strNazwaPliku, New ConstPinProvider(""))
                    Dim czytnik As String = pkcs11Store.Slots(2).Info.Description
                    pkcs11Store.Dispose()

                    ' The reader description chooses the panel. A matching reader gets the panel
                    ' for a reader with its own keypad; any other reader gets the panel with
                    ' txtPin, which stays hidden until the first click.
                    If czytnik.Contains("REINER SCT") Then
                        Me.pnlPodpisOsobisty.Parent = Me
                        Me.pnlPodpisOsobisty.Visible = True
                        Me.pnlPodpisOsobisty.Dock = DockStyle.Fill

                        ' Both panels start a two-step flow. The first click on "Kontynuuj" reads
                        ' and displays the card certificate, and the second click signs.
                        Me.cbtPodpisz.Text = "Kontynuuj"
                    Else
                        Me.pnlPodpisOsobistyPin.Parent = Me
                        Me.pnlPodpisOsobistyPin.Visible = True
                        Me.pnlPodpisOsobistyPin.Dock = DockStyle.Fill
                        Me.txtPin.Visible = False

                        Me.cbtPodpisz.Text = "Kontynuuj"
                    End If
                End If

                ' Signing happens inside the modal loop through cbtPodpisz_Click; the outcome is
                ' read from _aapPodpisdane once the dialog closes.
                Dim objWynik As DialogResult = Me.ShowDialog
                If objWynik = Windows.Forms.DialogResult.Cancel Then
                    Return enuWynik.Anuluj
                Else
                    If _aapPodpisdane.blnStatus Then
                        strDaneWy = _aapPodpisdane.strDaneWy
                        Return enuWynik.OK
                    Else
                        strDaneWy = ""
                        Select Case _aapPodpisdane.intWynik
                            Case enuWynik.Blad
                                Return enuWynik.Blad
                            Case enuWynik.Anuluj
                                Return enuWynik.Anuluj
                        End Select
                    End If
                End If
            End If


        Catch ex As Exception
            ' Unlike the other signing entry methods, an exception here is reported and returned
            ' as Blad.
            aafBlad(ex, 0, Me.Name, "aafPodpiszDowodOsobisty")
            Return enuWynik.Blad
        End Try

        If _aapPodpisdane.blnStatus Then
            Return enuWynik.OK
        Else
            Return enuWynik.Anuluj
        End If
    End Function


    ''' <summary>
    ''' Opens the dialog in CertyfikatDane mode and returns the base64 XML of the selected
    ''' certificate's subject fields.
    ''' </summary>
    Friend Function aafCertyfikatDanePobierz() As String
        Dim ret As String = ""

        Try
            aapOknoTryb = enuOknoTryb.CertyfikatDane
            Me.ShowDialog()

            ' The value comes from the aapCertyfikatDane field, which only the main button
            ' updates. Closing the dialog in any other way leaves the field as it was.
            ret = aapCertyfikatDane

        Catch ex As Exception
            aafBlad(ex, 0, Me.Name, "aafCertyfikatDanePobierz")
        End Try

        Return ret
    End Function

#Region "Events -> frmPodpis"
    ''' <summary>
    ''' Load runs inside ShowDialog after the entry method has set aapOknoTryb, so the button
    ''' caption can follow the mode.
    ''' </summary>
    Private Sub aafFrmLoad(sender As Object, e As System.EventArgs) Handles Me.Load
        Try
            lblWersja.Text = "ver: " & aapAplikacja.aapWersja.Trim

            ' The form is loaded minimized and switched back to Normal in aafFrmShown.
            Me.WindowState = FormWindowState.Minimized
            Dim objAssembly As Assembly = Assembly.GetExecutingAssembly
            ' The icon is an embedded resource, looked up in the namespace of this form's type.
            Me.Icon = New Drawing.Icon(objAssembly.GetManifestResourceStream(Me.GetType(), "icoTray1.ico"))
            Select Case aapOknoTryb
                Case enuOknoTryb.Podpis
                Case enuOknoTryb.CertyfikatDane
                    cbtPodpisz.Text = "Wybierz"
            End Select

        Catch ex As Exception
            aafBlad(ex, 0, Me.Name, "aafFrmLoad")
        End Try
    End Sub

    ''' <summary>
    ''' Runs once the dialog is visible. It drops the TopMost set by the entry methods, restores the
    ''' window, fills the certificate list and starts the inactivity timeout.
    ''' </summary>
    Private Sub aafFrmShown(sender As Object, e As System.EventArgs) Handles Me.Shown
        Try
            Me.TopMost = False
            ' Processes pending window messages before the window is restored and the certificate
            ' store is scanned.
            Application.DoEvents()

            Me.WindowState = FormWindowState.Normal

            Call aafFillCert()

            ' 180000 ms is three minutes. When it expires, aapTimerTimeout_Tick clicks Cancel, so
            ' an unattended dialog returns Anuluj.
            aapTimerTimeout.Interval = 180000
            aapTimerTimeout.Start()

        Catch ex As Exception
            aafBlad(ex, 0, Me.Name, "aafFrmShown")
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the list from the current user's store. It keeps certificates that have a private
    ''' key and pass aafIsCertKwalifikowany, the validity filter and the key identifier filter. It
    ''' runs at Shown and again whenever chkWazne changes.
    ''' </summary>
    Private Sub aafFillCert()
        Try

            ' Clear removes the columns as well as the items, so the columns are added again on
            ' every refresh.
            lsvCertyfikaty.Clear()
            lsvCertyfikaty.SmallImageList = imgIkony

            ' Column widths are fractions of the list width. For a 600-pixel list the columns get
            ' 178, 200, 98 and 98 pixels.
            lsvCertyfikaty.Columns.Add("Wystawiony dla", CInt(lsvCertyfikaty.Width / 3) - 22, HorizontalAlignment.Left)
            lsvCertyfikaty.Columns.Add("Wystawiony przez", CInt(lsvCertyfikaty.Width / 3), HorizontalAlignment.Left)
            lsvCertyfikaty.Columns.Add("Ważny do", CInt(lsvCertyfikaty.Width / 6 - 2), HorizontalAlignment.Center)
            lsvCertyfikaty.Columns.Add("Numer ser.", CInt(lsvCertyfikaty.Width / 6 - 2), HorizontalAlignment.Center)
            lsvCertyfikaty.BackColor = SystemColors.Info

            Dim fCertyfikat As X509Certificate2
            Dim osCertStore As X509Store
            ' The constructor that takes only a location opens the personal (My) store.
            ' OpenExistingOnly throws instead of creating a missing store, and the outer catch
            ' reports that.
            osCertStore = New X509Store(StoreLocation.CurrentUser)
            osCertStore.Open(OpenFlags.OpenExistingOnly)
            Dim lItemIndex As Integer = 0
            For i As Integer = 0 To osCertStore.Certificates.Count - 1
                ' Each certificate has its own Try, so one unreadable certificate is reported and
                ' skipped while the loop continues.
                Try
                    fCertyfikat = osCertStore.Certificates(i)

                    ' With chkWazne unchecked every certificate passes; with it checked, only
                    ' those valid at this moment pass.
                    If chkWazne.Checked = False OrElse (fCertyfikat.NotBefore <= DateTime.Now AndAlso fCertyfikat.NotAfter >= DateTime.Now) Then

                        If aapAplikacja.aapCertyfikatyNadrzedne.aafIsCertKwalifikowany(fCertyfikat) AndAlso fCertyfikat.HasPrivateKey = True Then
                            Dim strKEYIDCert As String = ""

                            ' Nothing is normalized to an empty string so that the comparison
                            ' below can call ToUpper and Trim.
                            If IsNothing(_aapPodpisdane.strIDKluczaPodmiotu) Then
                                _aapPodpisdane.strIDKluczaPodmiotu = ""
                            End If

                            For iKeyID As Integer = 0 To fCertyfikat.Extensions.Count - 1
                                ' Only the first extension with this OID is used, and its
                                ' SubjectKeyIdentifier is read as a hex string.
                                If fCertyfikat.Extensions(iKeyID).Oid.Value = "2.5.29.14" Then
                                    strKEYIDCert = CType(fCertyfikat.Extensions(iKeyID), System.Security.Cryptography.X509Certificates.X509SubjectKeyIdentifierExtension).SubjectKeyIdentifier
                                    Exit For
                                End If
                            Next iKeyID


                            ' Without that extension, the identifier becomes the SHA-1 of the
                            ' public key in upper-case hex, so such certificates can still be
                            ' compared with strIDKluczaPodmiotu.
                            If strKEYIDCert.Trim.Length = 0 Then
                                Dim sha1 As New System.Security.Cryptography.SHA1CryptoServiceProvider()
                                strKEYIDCert = aafHexStringFromBytes(sha1.ComputeHash(fCertyfikat.GetPublicKey())).ToUpper
                            End If


                            ' The comparison ignores case: a filter of "ab12" matches a
                            ' certificate whose identifier is "AB12". An empty filter admits every
                            ' certificate.
                            If _aapPodpisdane.strIDKluczaPodmiotu.ToUpper = strKEYIDCert.ToUpper OrElse _aapPodpisdane.strIDKluczaPodmiotu.Trim.Length = 0 Then
                                Dim strWystawionyDla As String = fCertyfikat.FriendlyName

                                ' The display name falls back from FriendlyName to the CN and then
                                ' to the full Subject.
                                If strWystawionyDla.Trim.Length = 0 Then
                                    If Me.aafCertyfikatGetCN(fCertyfikat).Trim.Length > 0 Then
                                        strWystawionyDla = Me.aafCertyfikatGetCN(fCertyfikat)
                                    Else
                                        strWystawionyDla = fCertyfikat.Subject
                                    End If
                                End If

                                Dim lvItem As ListViewItem = lsvCertyfikaty.Items.Add(strWystawionyDla)
                                lvItem.ImageIndex = 0
                                ' The certificate object is kept in Tag. The details button, the
                                ' menu item and the signing code all read the selected item's Tag.
                                lvItem.Tag = fCertyfikat

                                lvItem.SubItems.Add(fCertyfikat.GetNameInfo(X509NameType.SimpleName, True))
                                lvItem.SubItems.Add(Format(fCertyfikat.NotAfter, "yyyy-MM-dd"))

                                Dim strNrs As String = fCertyfikat.SerialNumber
                                ' Long serial numbers keep only their last ten characters. For
                                ' example, the 16-character serial "0123456789ABCDEF" is shown as
                                ' "...6789ABCDEF".
                                If strNrs.Trim.Length > 10 Then
                                    Dim intLp As Integer = strNrs.Length - 10
                                    If intLp > 0 Then
                                        strNrs = strNrs.Remove(0, intLp)
                                        strNrs = "..." & strNrs
                                    End If
                                End If

                                lvItem.SubItems.Add(strNrs)
                                ' Every second row gets a shaded background. lItemIndex counts
                                ' only the rows actually added, not the certificates that were
                                ' skipped.
                                If lItemIndex Mod 2 <> 0 Then
                                    lvItem.BackColor = Color.WhiteSmoke
                                End If
                                lItemIndex += 1
                                Dim strTmp As String = fCertyfikat.Subject
                                Dim strTmp2 As String = fCertyfikat.GetNameInfo(X509NameType.SimpleName, True)

                            End If
                        End If
                    End If
                Catch ex As Exception
                    aafBlad(ex, 0, Me.Name, "aafFillCert")
                End Try

            Next

            ' Places the details button at the start of the second column with the width of the
            ' first, so it follows the column widths computed above.
            cbtCertyfikatSzczegoly.Left = lsvCertyfikaty.Left + 2 + lsvCertyfikaty.Columns(0).Width
            cbtCertyfikatSzczegoly.Width = lsvCertyfikaty.Columns(0).Width

        Catch ex As Exception
            aafBlad(ex, 0, Me.Name, "aafFillCert")
        End Try

    End Sub

    Private Delegate Sub aafCertyfikatySzczegolyCallback(ByVal sender As Object, ByVal e As System.EventArgs)
    ''' <summary>
    ''' Shows the system certificate dialog for the selected row, owned by this form's window. A
    ''' call from another thread re-invokes itself on the UI thread.
    ''' </summary>
    Public Sub cbtCertyfikatSzczegoly_Click(sender As Object, e As EventArgs) Handles cbtCertyfikatSzczegoly.Click
        Try
            If Me.InvokeRequired Then
                'Cross-threaded operation
                Dim d As New aafCertyfikatySzczegolyCallback(AddressOf cbtCertyfikatSzczegoly_Click)
                Me.Invoke(d, New Object() {sender, e})

            Else
                If lsvCertyfikaty.SelectedIndices.Count = 0 Then
                    Beep()
                    MessageBox.Show("Wybierz certyfikat !!!", aapAplikacja.aapNazwa, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    X509Certificate2UI.DisplayCertificate(CType(lsvCertyfikaty.SelectedItems(0).Tag, X509Certificate2), Me.Handle)
                End If
            End If
        Catch ex As Exception
            aafBlad(ex, 0, Me.Name, "cbtCertyfikatSzczegoly_Click")
        End Try
    End Sub

    ''' <summary>
    ''' Same as the details button but without an owner window; the menu item calls it.
    ''' </summary>
    Public Sub aafShowCertyfikat()
        Try
            If lsvCertyfikaty.SelectedIndices.Count = 0 Then
                Beep()
                MessageBox.Show("Wybierz certyfikat !!!", aapAplikacja.aapNazwa, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                X509Certificate2UI.DisplayCertificate(CType(lsvCertyfikaty.SelectedItems(0).Tag, X509Certificate2))
            End If

        Catch ex As Exception
            aafBlad(ex, 0, Me.Name, "aafShowCertyfikat")
        End Try
    End Sub

    Private Sub mnuShowCertyfikat_Click(sender As Object, e As EventArgs) Handles mnuShowCertyfikat.Click
        Try
            aafShowCertyfikat()
        Catch ex As Exception
            aafBlad(ex, 0, Me.Name, "mnuShowCertyfikat_Click")
        End Try
    End Sub

    ''' <summary>
    ''' The list must be refilled because the validity filter is applied while the list is built,
    ''' not when it is displayed.
    ''' </summary>
    Private Sub chkWazne_CheckedChanged(sender As Object, e As EventArgs) Handles chkWazne.CheckedChanged
        Try
            aafFillCert()

        Catch ex As Exception
            aafBlad(ex, 0, Me.Name, "chkWazne_CheckedChanged")
        End Try
    End Sub


    ''' <summary>
    ''' Main button. In Podpis mode it either advances the identity-card flow or signs; in
    ''' CertyfikatDane mode it collects the subject fields and closes the dialog.
    ''' </summary>
    Private Sub cbtPodpisz_Click(sender As Object, e As EventArgs) Handles cbtPodpisz.Click
        ' Any click ends the inactivity timeout, including the first "Kontynuuj" step, and the
        ' timer is not started again.
        aapTimerTimeout.Stop()

        Select Case aapOknoTryb
            Case enuOknoTryb.Podpis
                ' The caption doubles as the step marker of the identity-card flow: "Kontynuuj"
                ' means the card certificate has not been shown yet.
                If cbtPodpisz.Text = "Kontynuuj" Then
                    If Me.pnlPodpisOsobisty.Visible Then
                        'Osobisty z czytnikiem z klawaiturka
                        Dim fCertyfikat As X509Certificate2 = Me.aafGetDowodCertyfikat

                        ' A Nothing certificate leaves the caption at "Kontynuuj", so the step can
                        ' be repeated. Read errors are already shown and rethrown by
                        ' aafGetDowodCertyfikat.
                        If IsNothing(fCertyfikat) = False Then
                            Me.lblPodpisOsobistyInfo1.Text = "Dokument zostanie podpisany certyfikatem wystawionym dla " & aafCertyfikatGetCN(fCertyfikat) & ControlChars.NewLine & "Jeżeli powyższe informacje zgadzają się z treścią dowodu osobistego kliknij klawisz Podpisz, a następnie poproś o wprowadzenie kodu PIN na czytniku."
                            cbtPodpisz.Text = "Podpisz"
                            ' Setting Tag to True tells the next click to sign with the card
                            ' instead of the list selection.
                            cbtPodpisz.Tag = True
                        End If
                        Exit Sub
                    ElseIf Me.pnlPodpisOsobistyPin.Visible Then
                        '1.Kontynuuj - Pokazanie PINa
                        '2.Podanie PINa przez użytkownika
                        Dim fCertyfikat As X509Certificate2 = Me.aafGetDowodCertyfikat

                        If IsNothing(fCertyfikat) = False Then
                            Me.lblInfo2.Text = "Dokument zostanie podpisany certyfikatem wystawionym dla " & aafCertyfikatGetCN(fCertyfikat) & ControlChars.NewLine & "Jeżeli powyższe informacje zgadzają się z treścią dowodu osobistego wprowadź numer PIN, a następnie kliknij klawisz Podpisz."
                            Me.txtPin.Visible = True
                            ' The button stays disabled until txtPin_TextChanged sees six numeric
                            ' characters.
                            cbtPodpisz.Enabled = False
                            cbtPodpisz.Text = "Podpisz"
                            cbtPodpisz.Tag = True
                        End If

                        Exit Sub
                    End If
                Else
                    ' Handles the second step of the card flow and the normal list flow. The PIN
                    ' length is checked only while the PIN panel is showing.
                    Dim bPinOk As Boolean = True
                    If Me.pnlPodpisOsobistyPin.Visible Then
                        ' The check counts trimmed characters, so "12345" and "1234567" both fail.
                        If Me.txtPin.Text.Trim.Length <> 6 Then
                            bPinOk = False
                            MessageBox.Show("Nieprawidłowa długość numeru PIN!", "appRennenexSign", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        End If
                    End If

                    If bPinOk Then
                        ' Tag is True only after a card certificate was shown. If Tag was never
                        ' set, the comparison with Nothing is False and the list selection is
                        ' used.
                        If cbtPodpisz.Tag = True Then
                            Call aafPodpiszSzyfruj()
                            ' Only success closes the dialog; after a failure the form stays open
                            ' for another attempt.
                            If _aapPodpisdane.blnStatus Then DialogResult = Windows.Forms.DialogResult.OK
                        ElseIf lsvCertyfikaty.SelectedIndices.Count = 0 Then
                            Beep()
                            aafMessageBox("Wybierz certyfikat !!!", "", "", MessageBoxIcon.Information, MessageBoxButtons.OK)
                        Else
                            Dim fCert As X509Certificate2
                            fCert = CType(lsvCertyfikaty.SelectedItems(0).Tag, X509Certificate2)

                            ' Validity is checked again here because the list may show expired
                            ' certificates while chkWazne is unchecked.
                            If fCert.NotBefore <= DateTime.Now AndAlso fCert.NotAfter >= DateTime.Now Then
                                lblProces.Visible = True
                                lblProces.Text = "Trwa podpisywanie i szyfrowanie danych. Proszę czekać ..."
                                ' Refresh paints the progress label before the blocking signing
                                ' call.
                                Me.Refresh()

                                Call aafPodpiszSzyfruj()

                                ' Setting DialogResult closes the modal dialog. On failure the
                                ' form stays open so another certificate can be tried.
                                If _aapPodpisdane.blnStatus Then
                                    DialogResult = Windows.Forms.DialogResult.OK
                                End If

                                lblProces.Visible = False

                            Else
                                ' The message lists the certificate's validity bounds, and the
                                ' dialog stays open for another choice.
                                MessageBox.Show("Wybrany certyfikat nie uzyskał jeszcze wazności lub utracił ważność. Złożenie podpisu nie jest możliwe." & ControlChars.NewLine & "Proszę wybrać inny certyfikat i spróbować jeszcze raz." & ControlChars.NewLine & ControlChars.NewLine & "Początek okresu ważności certyfikatu: " & Format(fCert.NotBefore, "yyyy-MM-dd HH:mm:ss").Trim & ControlChars.NewLine & "Koniec okresu ważności certyfikatu: " & Format(fCert.NotAfter, "yyyy-MM-dd HH:mm:ss").Trim, "appRennenexSign", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            End If
                        End If
                    End If
                End If

            Case enuOknoTryb.CertyfikatDane
                ' Clicking without a selection stores an empty string and still closes the dialog.
                aapCertyfikatDane = aafCertyfikatDane()
                Me.Close()
        End Select
    End Sub

    ''' <summary>
    ''' Cancel closes the dialog, and each signing entry method maps it to Anuluj.
    ''' </summary>
    Private Sub cbtAnuluj_Click(sender As Object, e As EventArgs) Handles cbtAnuluj.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    ''' <summary>
    ''' Returns the CN value from the Subject, or an empty string when no part contains "CN=".
    ''' </summary>
    Private Function aafCertyfikatGetCN(cert As X509Certificate2) As String
        Dim ret As String = ""

        ' The Subject is split at every comma, so a quoted CN that contains a comma is cut in two.
        ' A part without "=" makes Substring throw.
        Dim arDane() As String = cert.Subject().Split(","c)
        For i As Integer = 0 To arDane.Length - 1
            If arDane(i).Trim.Length > 0 Then
                Dim strLine As String = arDane(i).Trim
                Dim iPos As Integer = strLine.IndexOf("=")
                ' For example, " CN=Example Name" trims to "CN=Example Name", IndexOf gives 2, the
                ' substring is "=Example Name", and removing "=" leaves "Example Name". Any "="
                ' inside the value is removed as well.
                Dim strVal As String = strLine.Substring(iPos, strLine.Length - iPos)
                strVal = strVal.Replace("=", "")

                If strLine.Contains("CN=") Then
                    ret = strVal
                    Exit For
                End If
            End If
        Next

        Return ret
    End Function

    ''' <summary>
    ''' Builds an XML record of the selected certificate's subject fields and returns it
    ''' base64-encoded from UTF-8. With no selection it shows a message and returns an empty string.
    ''' </summary>
    Private Function aafCertyfikatDane() As String
        Dim ret As String = ""

        If lsvCertyfikaty.SelectedIndices.Count = 0 Then
            Beep()
            aafMessageBox("Wybierz certyfikat !!!", "", "", MessageBoxIcon.Information, MessageBoxButtons.OK)
        Else
            Dim cert As X509Certificate2
            cert = CType(lsvCertyfikaty.SelectedItems(0).Tag, X509Certificate2)

            Dim W As String = ""
            Dim M As String = ""
            Dim O As String = ""
            Dim OU As String = ""
            Dim nip As String = ""
            Dim pesel As String = ""
            Dim SN As String = ""
            Dim G As String = ""

            If Not IsNothing(cert) Then
                Dim arDane() As String = cert.Subject().Split(","c)

                For i As Integer = 0 To arDane.Length - 1
                    If arDane(i).Trim.Length > 0 Then
                        Dim strLine As String = arDane(i).Trim
                        Dim iPos As Integer = strLine.IndexOf("=")
                        Dim strVal As String = strLine.Substring(iPos, strLine.Length - iPos)
                        strVal = strVal.Replace("=", "")

                        ' Each part goes to the first key it contains, in the order of these
                        ' tests, so the ElseIf order decides where a part lands.
                        If strLine.Contains("S=") Then
                            W = strVal
                        ElseIf strLine.Contains("L=") Then
                            M = strVal
                        ElseIf strLine.Contains("O=") Then
                            O = strVal
                        ElseIf strLine.Contains("OU=") Then
                            OU = strVal
                        ElseIf strLine.Contains("SERIALNUMBER=") Then
                            Dim strArg As String = strVal

                            Dim strTmp As String = ""
                            Dim blnAdd As Boolean = True
                            ' Characters collect in strTmp until it reads "PESEL:" or "NIP:". The
                            ' next 11 or 10 characters then go to pesel or nip, and collecting
                            ' restarts. For example, "NIP:1234567890" gives nip "1234567890". A
                            ' prefix is recognized only at the start of the value or right after a
                            ' completed number.
                            For iArg As Integer = 0 To strArg.Length - 1
                                If strTmp.Trim = "PESEL:" Then
                                    blnAdd = False
                                    pesel &= strArg(iArg)
                                    If pesel.Trim.Length = 11 Then
                                        strTmp = ""
                                        blnAdd = True
                                    End If
                                    pesel = pesel.Trim
                                ElseIf strTmp.Trim = "NIP:" Then
                                    blnAdd = False
                                    nip &= strArg(iArg)
                                    If nip.Trim.Length = 10 Then
                                        strTmp = ""
                                        blnAdd = True
                                    End If
                                    nip = nip.Trim
                                Else
                                    If blnAdd Then
                                        strTmp &= strArg(iArg)
                                    End If
                                End If
                            Next
                        ElseIf strLine.Contains("SN=") Then
                            SN = strVal
                        ElseIf strLine.Contains("G=") Then
                            G = strVal
                        End If
                    End If
                Next

                Dim strXML As String

                ' Fields missing from the Subject produce empty elements, so all eight elements
                ' always appear, in this fixed order.
                strXML = "<Certyfikat>"
                strXML += "<Imie>" & G & "</Imie>"
                strXML += "<Nazwisko>" & SN & "</Nazwisko>"
                strXML += "<Pesel>" & pesel & "</Pesel>"
                strXML += "<Nip>" & nip & "</Nip>"
                strXML += "<Miejscowosc>" & M & "</Miejscowosc>"
                strXML += "<Wojewodztwo>" & W & "</Wojewodztwo>"
                strXML += "<O>" & O & "</O>"
                strXML += "<OU>" & OU & "</OU></Certyfikat>"


                ret = Convert.ToBase64String(Encoding.UTF8.GetBytes(strXML))
            End If
        End If

        Return ret
    End Function

#End Region

    ''' <summary>
    ''' Returns the first certificate on the token in the slot at index 2 of the card reader driver.
    ''' Errors are shown to the user and then rethrown to the caller.
    ''' </summary>
    Private Function aafGetDowodCertyfikat() As X509Certificate2
        Dim ret As X509Certificate2 = Nothing

        Try

            Dim _64Bit As Boolean = Environment.Is64BitOperatingSystem
            Dim strNazwaPliku = "C:\Program Files\PWPW\e-dowod\64\e-dowod-pkcs11-64.dll"
            If Not _64Bit Then
                strNazwaPliku = "C:\Program Files\PWPW\e-dowod\32\e-dowod-pkcs11-32.dll"
            End If

            If File.Exists(strNazwaPliku) = False Then
                Throw New Exception("Nie odnaleziono sterownika dla czytnika dowodu osobistego. Upewnij się, że oprogramowanie e-Dowód manager jest zainstalowane.")
            Else
                ' Using disposes the store before the method returns.
                Using pkcs11Store As Pkcs11X509Store = New Pkcs11X509Store(strNazwaPliku, New ConstPinProvider(""))

                    ' A slot without a token is turned into an exception with its own message.
                    If IsNothing(pkcs11Store.Slots(2).Token) Then
                        Throw New Exception("Dowód osobisty nie zawiera certyfikatu podpisu osobistego lub wystąpił błąd podczas komunikacji czytnika z dowodem osobistym. Wyjmij dowód z czytnika i powtórz operację.")
                    Else
                        ret = pkcs11Store.Slots(2).Token.Certificates(0).Info.ParsedCertificate
                    End If
                End Using
            End If
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show("Wystąpił błąd podczas identyfikacji za pomocą e-Dowodu. Szczegóły błędu: " & ControlChars.NewLine & ex.Message, "appRennenexSign", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Throw ex
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Does the actual signing for the current intFormat and writes the result into _aapPodpisdane.
    ''' It catches its own errors, sets intWynik for the cancel and error cases, and returns
    ''' blnStatus.
    ''' </summary>
    Private Function aafPodpiszSzyfruj() As Boolean
        ' Cleared first, so any path that does not reach the end of a branch returns False.
        _aapPodpisdane.blnStatus = False

        Try
            ' The identity-card branch needs no list selection; every other format uses the
            ' certificate selected from the Windows store.
            If _aapPodpisdane.intFormat = enuPodpiszTryb.Xades_BES_eDowod Then

                Dim pkcs11Store As Pkcs11X509Store = Nothing
                Try
                    Dim _64Bit As Boolean = Environment.Is64BitOperatingSystem
                    Dim strNazwaPliku = "C:\Program Files\PWPW\e-dowod\64\e-dowod-pkcs11-64.dll"
                    If Not _64Bit Then
                        strNazwaPliku = "C:\Program Files\PWPW\e-dowod\32\e-dowod-pkcs11-32.dll"
                    End If

                    If File.Exists(strNazwaPliku) = False Then
                        Throw New Exception("Nie odnaleziono sterownika dla czytnika dowodu osobistego. Upewnij się, że oprogramowanie e-Dowód manager jest zainstalowane.")
                    End If

                    ' This opening of the store, unlike the earlier ones, receives the text of
                    ' txtPin as the PIN.
                    pkcs11Store = New Pkcs11X509Store(strNazwaPliku, New ConstPinProvider(txtPin.Text))
                    If IsNothing(pkcs11Store.Slots(2).Token) Then
                        Throw New Exception("Dowód osobisty nie zawiera certyfikatu podpisu osobistego lub wystąpił błąd podczas komunikacji czytnika z dowodem osobistym. Wyjmij dowód z czytnika i powtórz operację.")
                    End If

                    'Read the signature certificate from the card
                    Dim cert As Global.Net.Pkcs11Interop.X509Store.Pkcs11X509Certificate = pkcs11Store.Slots(2).Token.Certificates(0)

                    'Get private key
                    Dim privateKey As System.Security.Cryptography.ECDsa = cert.GetECDsaPrivateKey()

                    'Content of certificate
                    Dim certData As X509Certificate2 = cert.Info.ParsedCertificate

                    'Create XML document from data
                    Dim xmlDoc As New XmlDocument()
                    ' PreserveWhitespace keeps the input's whitespace, so the canonical form that
                    ' is signed matches the text written out at the end.
                    xmlDoc.PreserveWhitespace = True
                    xmlDoc.LoadXml(_aapPodpisdane.strDaneWe)

                    'Initialize XadesSignedXml object.
                    Dim signedXml As New XadesSignedXml(False, xmlDoc)

                    'Set id for signature node.
                    signedXml.Signature.Id = "Id-" + Guid.NewGuid().ToString()

                    'Transformation
                    Dim envelopeSignature As New XmlDsigEnvelopedSignatureTransform()

                    'Reference to the document to be signed.
                    Dim r As New Reference()

                    'Set id for the reference.
                    r.Id = "Id-" + Guid.NewGuid().ToString()
                    ' An empty URI references the whole containing document. The enveloped
                    ' transform, added before exclusive canonicalization, removes the Signature
                    ' itself before hashing.
                    r.Uri = ""

                    'Add transform.
                    r.AddTransform(envelopeSignature)

                    'Set digest method
                    r.DigestMethod = "http://www.w3.org/2001/04/xmlenc#sha256"
                    Dim c14 As New XmlDsigExcC14NTransform()
                    r.AddTransform(c14)

                    'Add ref.
                    signedXml.AddReference(r)

                    'Set private key
                    If Not IsNothing(privateKey) Then
                        ' A card certificate without an obtainable ECDsa key ends in an exception,
                        ' which is shown and rethrown below.
                        signedXml.SigningKey = privateKey
                    Else
                        Throw New Exception("Brak klucza prywatnego dla certyfikatu podpisu osobistego. Wyjmij dowód z czytnika i powtórz operację.")
                    End If

                    'Add KeyInfo element
                    Dim keyInfo As New KeyInfo()
                    ' WholeChain places the signer certificate and its chain certificates in
                    ' KeyInfo.
                    keyInfo.AddClause(New KeyInfoX509Data(certData, X509IncludeOption.WholeChain))
                    signedXml.KeyInfo = keyInfo

                    'Generate XadesObject for saving KeyInfo
                    Dim xadesObject As New XadesObject()
                    ' The qualifying properties point at the signature through "#" plus
                    ' Signature.Id, so Signature.Id must already be set when Target is assigned.
                    xadesObject.Id = "Id-" + Guid.NewGuid().ToString()

                    'Set id of element to witch belongs qualifying properties
                    xadesObject.QualifyingProperties.Target = "#" & signedXml.Signature.Id
                    Dim qDocument As New XmlDocument()

                    'Create SigningCertificate element
                    Dim xadesc As New Cert()

                    xadesc.IssuerSerial.X509IssuerName = certData.IssuerName.Name

                    Dim kidDat As New KeyInfoX509Data()
                    ' AddIssuerSerial converts the certificate's hexadecimal serial into the
                    ' decimal form used in X509SerialNumber; hex 0A, for example, becomes 10. The
                    ' temporary KeyInfoX509Data exists only for that conversion.
                    kidDat.AddIssuerSerial(certData.IssuerName.Name, certData.SerialNumber)

                    Dim x509IssuerSerial As X509IssuerSerial = CType((kidDat.IssuerSerials(0)), X509IssuerSerial)
                    Dim serialNumber As String = x509IssuerSerial.SerialNumber

                    xadesc.IssuerSerial.X509SerialNumber = serialNumber

                    ' GetCertHash returns the SHA-1 hash of the certificate, which matches the
                    ' SHA-1 digest method declared here; changing one requires changing the other.
                    xadesc.CertDigest.DigestMethod.Algorithm = "http://www.w3.org/2000/09/xmldsig#sha1"
                    xadesc.CertDigest.DigestValue = certData.GetCertHash()

                    xadesObject.QualifyingProperties.SignedProperties.Id = "Id-" + Guid.NewGuid().ToString()

                    'Add certificate
                    xadesObject.QualifyingProperties.SignedProperties.SignedSignatureProperties.SigningCertificate.CertCollection.Add(xadesc)

                    ' No explicit policy identifier is written; the policy is marked as implied.
                    xadesObject.QualifyingProperties.SignedProperties.SignedSignatureProperties.SignaturePolicyIdentifier.SignaturePolicyImplied = True

                    'Set signing time
                    Dim sTime As DateTime = New DateTime()
                    ' The signing time comes from clsNtp.aafGetNetworkTime, not from the local
                    ' clock.
                    sTime = clsNtp.aafGetNetworkTime

                    If IsNothing(sTime) Then
                        Throw New Exception("Pobranie aktualnego czasu z serwera NTP nie powiodło się. Połączenie z serwerami czasu urzędowego tempus1.gum.gov.pl lub tempus2.gum.gov.pl zostało zablokowane przez zapore sieciową lub wystąpił problem z siecią w Kancelarii.")
                    Else
                        xadesObject.QualifyingProperties.SignedProperties.SignedSignatureProperties.SigningTime = sTime

                        'Add Xades object
                        signedXml.AddXadesObject(xadesObject)

                        'Set canocalization method and signature method
                        signedXml.SignedInfo.CanonicalizationMethod = "http://www.w3.org/2001/10/xml-exc-c14n#"
                        ' The ECDSA method URI matches the card's ECDsa key; the RSA branches use
                        ' rsa-sha256 instead.
                        signedXml.SignedInfo.SignatureMethod = "http://www.w3.org/2001/04/xmldsig-more#ecdsa-sha256"

                        'Compute signature
                        signedXml.ComputeSignature()

                        'Set id to signature value
                        signedXml.SignatureValueId = "Id-" + Guid.NewGuid().ToString()

                        ' SignatureValue lies outside SignedInfo, so the Id assigned to it after
                        ' ComputeSignature does not change what was signed.
                        Dim xadesSignature As XmlElement = signedXml.GetXml()


                        Dim tmpDoc As New XmlDocument()

                        'Attach signature to document
                        xmlDoc.DocumentElement.AppendChild(xmlDoc.ImportNode(xadesSignature, True))

                        ' The signature has just been appended as the last child of the root, and
                        ' the enveloped transform lets a verifier leave it out. The trimmed
                        ' OuterXml is then encoded as UTF-8 and base64.
                        Dim arByte() As Byte = System.Text.Encoding.UTF8.GetBytes(xmlDoc.OuterXml.Trim)
                        _aapPodpisdane.strDaneWy = Convert.ToBase64String(arByte)
                        _aapPodpisdane.blnStatus = True
                        _aapPodpisdane.intWynik = enuWynik.OK
                    End If

                Catch ex As Exception
                    ' The error is shown here and rethrown, and the outer catches of this method
                    ' record it, so the exception does not leave this method.
                    System.Windows.Forms.MessageBox.Show("Wystąpił błąd podczas podpisywania za pomocą e-Dowodu. Szczegóły błędu: " & ControlChars.NewLine & ex.Message, "appRennenexSign", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Throw ex
                Finally
                    ' The store is disposed on success and failure alike.
                    If Not IsNothing(pkcs11Store) Then pkcs11Store.Dispose()
                End Try

            Else
                ' Without a selection only a message is shown, and blnStatus stays False.
                If lsvCertyfikaty.SelectedIndices.Count = 0 Then
                    Beep()
                    aafMessageBox("Wybierz certyfikat !!!", "", "", MessageBoxIcon.Information, MessageBoxButtons.OK)
                Else
                    Dim fCertyfikat As X509Certificate2
                    fCertyfikat = CType(lsvCertyfikaty.SelectedItems(0).Tag, X509Certificate2)

                    If IsNothing(fCertyfikat) = False Then
                        Select Case _aapPodpisdane.intFormat
                            Case enuPodpiszTryb.Pkcs7
                                Dim arDatBin() As Byte = Encoding.UTF8.GetBytes(_aapPodpisdane.strDaneWe)
                                ' ContentInfo wraps the UTF-8 bytes of strDaneWe. The signature is
                                ' not detached, so the encoded message carries the content itself.
                                Dim ci As New ContentInfo(arDatBin)

                                ' ComputeSignature below passes False for silent, so the key
                                ' provider may show its own prompt, such as a PIN dialog.
                                Dim signedCms As New SignedCms(ci)

                                ' Define cmsSigner for the signer.
                                Dim cmsSigner As New CmsSigner With {.Certificate = fCertyfikat}

                                ' Sign the PKCS #7 message.
                                signedCms.ComputeSignature(cmsSigner, False)

                                ' Encode the PKCS #7 message.
                                arDatBin = signedCms.Encode()

                                ' Encode gives the DER bytes of the whole signed message, returned
                                ' as base64.
                                _aapPodpisdane.strDaneWy = Convert.ToBase64String(arDatBin)
                                _aapPodpisdane.blnStatus = True
                                _aapPodpisdane.intWynik = enuWynik.OK

                            Case enuPodpiszTryb.XmlDSig
                                Dim arDaneBinIn() As Byte = Encoding.UTF8.GetBytes(_aapPodpisdane.strDaneWe)

                                ' The loop signs again only after a chain error followed by a
                                ' successful aafInstalujCertyfikatyUrzedow. Every other outcome
                                ' clears the flag and leaves the loop.
                                Dim blnDerCertNotImportedToRoot As Boolean = True

                                While blnDerCertNotImportedToRoot
                                    Try
                                        ' Maps the rsa-sha256 URI to
                                        ' RSAPKCS1SHA256SignatureDescription so SignedXml can
                                        ' resolve the SignatureMethod assigned below.
                                        CryptoConfig.AddAlgorithm(GetType(RSAPKCS1SHA256SignatureDescription), "http://www.w3.org/2001/04/xmldsig-more#rsa-sha256")


                                        Dim xDokument As New XmlDocument

                                        ' Unlike the XAdES branches, whitespace is dropped on
                                        ' load, and the signed result is re-parsed from its text
                                        ' below before it is checked.
                                        xDokument.PreserveWhitespace = False
                                        xDokument.LoadXml(_aapPodpisdane.strDaneWe)

                                        Dim keyinfo As New KeyInfo
                                        keyinfo.AddClause(New KeyInfoX509Data(fCertyfikat, X509IncludeOption.WholeChain))

                                        Dim SignedXml As New SignedXml(xDokument)

                                        SignedXml.KeyInfo = keyinfo

                                        Dim oSignatureCSP As RSACryptoServiceProvider = Nothing

                                        Try
                                            ' aafUpgradeCsp reopens the same key container under
                                            ' provider type 24. Any failure here, including a key
                                            ' that is not an RSACryptoServiceProvider, is caught,
                                            ' and the certificate's own PrivateKey is used
                                            ' instead.
                                            oSignatureCSP = aafUpgradeCsp(CType(fCertyfikat.PrivateKey, System.Security.Cryptography.RSACryptoServiceProvider))

                                            ' A 1024-bit key whose container is already on
                                            ' provider type 24 drops the reopened key, which also
                                            ' leads to the PrivateKey fallback.
                                            If oSignatureCSP.KeySize = 1024 AndAlso oSignatureCSP.CspKeyContainerInfo.ProviderType = 24 Then
                                                oSignatureCSP = Nothing
                                            End If
                                        Catch ex As Exception

                                        End Try

                                        If Not IsNothing(oSignatureCSP) Then
                                            SignedXml.SigningKey = oSignatureCSP
                                        Else
                                            SignedXml.SigningKey = fCertyfikat.PrivateKey
                                        End If

                                        SignedXml.SignedInfo.SignatureMethod = "http://www.w3.org/2001/04/xmldsig-more#rsa-sha256"

                                        Dim refX As New Reference
                                        ' An empty URI together with the enveloped transform signs
                                        ' the whole document except the Signature that will be
                                        ' appended to it.
                                        refX.Uri = ""

                                        Dim transfX As New System.Security.Cryptography.Xml.XmlDsigEnvelopedSignatureTransform
                                        refX.AddTransform(transfX)
                                        refX.DigestMethod = "http://www.w3.org/2001/04/xmlenc#sha256"

                                        SignedXml.AddReference(refX)

                                        SignedXml.ComputeSignature()

                                        Dim xmlDigitalSignature As XmlElement = SignedXml.GetXml()

                                        Dim xDokument_DO As New XmlDocument
                                        ' The signed document is rebuilt from text and the
                                        ' signature is imported into that copy, so the check below
                                        ' runs on exactly what will be returned.
                                        xDokument_DO.LoadXml(xDokument.OuterXml)

                                        xDokument_DO.DocumentElement.AppendChild(xDokument_DO.ImportNode(xmlDigitalSignature, True))

                                        Dim SXML As New SignedXml(xDokument_DO)
                                        SXML.LoadXml(CType(xDokument_DO.GetElementsByTagName("Signature").Item(0), System.Xml.XmlElement))
                                        ' CheckSignature with no arguments takes the key from
                                        ' KeyInfo. A failed check shows a message, writes the
                                        ' document to podpis-nieprawidlowy.xml in the current
                                        ' directory and leaves blnStatus False.
                                        Dim bPodpisPoprawny As Boolean = SXML.CheckSignature()

                                        If Not bPodpisPoprawny Then
                                            MessageBox.Show("Sygnatura podpisu elektronicznego jest niepoprawna! Możliwą przyczyną problemu jest nieaktualne oprogramowanie czytnika kart kryptograficznych lub błędnie wygenerowany certyfikat podpisu.")
                                            File.WriteAllText("podpis-nieprawidlowy.xml", xDokument_DO.InnerXml)
                                        Else
                                            arDaneBinIn = System.Text.Encoding.UTF8.GetBytes(xDokument_DO.OuterXml.Trim)

                                            _aapPodpisdane.strDaneWy = Convert.ToBase64String(arDaneBinIn)
                                            _aapPodpisdane.blnStatus = True
                                            _aapPodpisdane.intWynik = enuWynik.OK
                                        End If

                                        ' Reached both on success and after a failed check, and
                                        ' ends the loop.
                                        blnDerCertNotImportedToRoot = False
                                    Catch ex As CryptographicException
                                        ' Only exception messages equal to one of these two texts,
                                        ' compared case-insensitively after trimming, count as
                                        ' chain errors; any other CryptographicException is
                                        ' rethrown.
                                        If ex.Message.Trim.ToUpper = "Nie można wbudować łańcucha certyfikatów do zaufanego urzędu głównego.".ToUpper OrElse ex.Message.Trim.ToUpper = "Wystąpił wewnętrzny błąd obsługi łańcucha certyfikatów.".ToUpper Then
                                            blnDerCertNotImportedToRoot = False

                                            MessageBox.Show("W systemie Windows nie zainstalowano certyfikatów nadrzędnych podpisu elektronicznego (powinny być dostarczone razem z podpisem elektronicznym)." & vbNewLine & vbNewLine & "Program appRennenexSign podejmie próbę instalacji brakujących certyfikatów. W przypadku pojawienia się komunikatów systemu Windows dotyczących zabezpieczeń komputera należy potwierdzić chęć modyfikacji zawartości magazynu certyfikatów.", "appRennenexSign", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                            ' When installation succeeds, the flag is set again
                                            ' and the whole signature is rebuilt from the start.
                                            ' When it fails, the loop ends with blnStatus False
                                            ' and intWynik untouched.
                                            If aapAplikacja.aapCertyfikatyNadrzedne.aafInstalujCertyfikatyUrzedow(fCertyfikat) Then
                                                blnDerCertNotImportedToRoot = True

                                                MessageBox.Show("Certyfikat nadrzędny został zainstalowany. Operacja podpisywania zostanie kontynuowana.", "appRennenexSign", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                            End If
                                        Else
                                            blnDerCertNotImportedToRoot = False

                                            Throw ex
                                        End If
                                    Catch ex As Exception
                                        ' Non-cryptographic errors go straight to the outer catch,
                                        ' which sets intWynik to Blad.
                                        Throw ex
                                    End Try
                                End While

                            ' Builds the same enveloped XAdES structure as the identity-card
                            ' branch, but signs with the store certificate's RSA key and
                            ' rsa-sha256.
                            Case enuPodpiszTryb.Xades_BES


                                Dim blnDerCertNotImportedToRoot As Boolean = True

                                While blnDerCertNotImportedToRoot
                                    Try
                                        CryptoConfig.AddAlgorithm(GetType(RSAPKCS1SHA256SignatureDescription), "http://www.w3.org/2001/04/xmldsig-more#rsa-sha256")

                                        'Create XML document from data
                                        Dim xmlDoc As New XmlDocument()
                                        ' Whitespace is kept so the canonical form that is signed
                                        ' matches the serialized output.
                                        xmlDoc.PreserveWhitespace = True
                                        xmlDoc.LoadXml(_aapPodpisdane.strDaneWe)

                                        'Initialize XadesSignedXml object.
                                        Dim signedXml As New XadesSignedXml(False, xmlDoc)

                                        'Set id for signature node.
                                        signedXml.Signature.Id = "Id-" + Guid.NewGuid().ToString()

                                        'Transformation
                                        Dim envelopeSignature As New XmlDsigEnvelopedSignatureTransform()

                                        'Reference to the document to be signed.
                                        Dim r As New Reference()

                                        'Set id for the reference.
                                        r.Id = "Id-" + Guid.NewGuid().ToString()
                                        ' A whole-document reference: the enveloped transform
                                        ' strips the appended Signature before digesting, and
                                        ' exclusive canonicalization follows it.
                                        r.Uri = ""

                                        'Add transform.
                                        r.AddTransform(envelopeSignature)

                                        'Set digest method
                                        r.DigestMethod = "http://www.w3.org/2001/04/xmlenc#sha256"
                                        Dim c14 As New XmlDsigExcC14NTransform()
                                        r.AddTransform(c14)

                                        'Add ref.
                                        signedXml.AddReference(r)

                                        Dim oSignatureCSP As RSACryptoServiceProvider = Nothing

                                        Try
                                            ' The key is chosen as in the XmlDSig branch: the
                                            ' reopened type 24 key when available, otherwise
                                            ' fCertyfikat.PrivateKey.
                                            oSignatureCSP = aafUpgradeCsp(CType(fCertyfikat.PrivateKey, System.Security.Cryptography.RSACryptoServiceProvider))

                                            If oSignatureCSP.KeySize = 1024 AndAlso oSignatureCSP.CspKeyContainerInfo.ProviderType = 24 Then
                                                oSignatureCSP = Nothing
                                            End If
                                        Catch ex As Exception
                                        End Try

                                        If Not IsNothing(oSignatureCSP) Then
                                            signedXml.SigningKey = oSignatureCSP
                                        Else
                                            signedXml.SigningKey = fCertyfikat.PrivateKey
                                        End If

                                        'Add KeyInfo element
                                        Dim keyInfo As New KeyInfo()
                                        keyInfo.AddClause(New KeyInfoX509Data(fCertyfikat, X509IncludeOption.WholeChain))
                                        signedXml.KeyInfo = keyInfo


                                        'Generate XadesObject for saving KeyInfo
                                        Dim xadesObject As New XadesObject()
                                        ' Signature.Id was assigned earlier in this pass, so the
                                        ' Target set next links the qualifying properties to this
                                        ' signature.
                                        xadesObject.Id = "Id-" + Guid.NewGuid().ToString()

                                        'Set id of element to witch belongs qualifying properties
                                        xadesObject.QualifyingProperties.Target = "#" & signedXml.Signature.Id
                                        Dim qDocument As New XmlDocument()

                                        'Create SigningCertificate element
                                        Dim xadesc As New Cert()
                                        xadesc.IssuerSerial.X509IssuerName = fCertyfikat.IssuerName.Name


                                        Dim store As X509Store = New X509Store(StoreName.Root, StoreLocation.CurrentUser)
                                        store.Open(OpenFlags.OpenExistingOnly)

                                        Dim kidDat As New KeyInfoX509Data()
                                        ' As in the card branch, the hex serial is converted to
                                        ' decimal through AddIssuerSerial.
                                        kidDat.AddIssuerSerial(fCertyfikat.IssuerName.Name, fCertyfikat.SerialNumber)

                                        Dim x509IssuerSerial As X509IssuerSerial = CType((kidDat.IssuerSerials(0)), X509IssuerSerial)
                                        Dim serialNumber As String = x509IssuerSerial.SerialNumber


                                        xadesc.IssuerSerial.X509SerialNumber = serialNumber

                                        xadesc.CertDigest.DigestMethod.Algorithm = "http://www.w3.org/2000/09/xmldsig#sha1"
                                        ' GetCertHash is SHA-1, matching the SHA-1 DigestMethod
                                        ' declared just above.
                                        xadesc.CertDigest.DigestValue = fCertyfikat.GetCertHash()

                                        xadesObject.QualifyingProperties.SignedProperties.Id = "Id-" + Guid.NewGuid().ToString()

                                        'Add certificate
                                        xadesObject.QualifyingProperties.SignedProperties.SignedSignatureProperties.SigningCertificate.CertCollection.Add(xadesc)

                                        xadesObject.QualifyingProperties.SignedProperties.SignedSignatureProperties.SignaturePolicyIdentifier.SignaturePolicyImplied = True

                                        'Set signing time
                                        Dim sTime As DateTime = New DateTime()
                                        ' The signing time again comes from
                                        ' clsNtp.aafGetNetworkTime.
                                        sTime = clsNtp.aafGetNetworkTime

                                        If IsNothing(sTime) Then
                                            Throw New Exception("Pobranie aktualnego czasu z serwera NTP nie powiodło się. Połączenie z serwerami czasu urzędowego tempus1.gum.gov.pl lub tempus2.gum.gov.pl zostało zablokowane przez zapore sieciową lub wystąpił problem z siecią w Kancelarii.")
                                        Else
                                            xadesObject.QualifyingProperties.SignedProperties.SignedSignatureProperties.SigningTime = sTime

                                            'Add Xades object
                                            signedXml.AddXadesObject(xadesObject)

                                            'Set canocalization method and signature method
                                            signedXml.SignedInfo.CanonicalizationMethod = "http://www.w3.org/2001/10/xml-exc-c14n#"
                                            ' This URI resolves through the
                                            ' RSAPKCS1SHA256SignatureDescription registration at
                                            ' the top of the loop body.
                                            signedXml.SignedInfo.SignatureMethod = "http://www.w3.org/2001/04/xmldsig-more#rsa-sha256"

                                            'Compute signature
                                            signedXml.ComputeSignature()

                                            'Set id to signature value
                                            signedXml.SignatureValueId = "Id-" + Guid.NewGuid().ToString()

                                            Dim xadesSignature As XmlElement = signedXml.GetXml()


                                            Dim tmpDoc As New XmlDocument()

                                            'Attach signature to document
                                            xmlDoc.DocumentElement.AppendChild(xmlDoc.ImportNode(xadesSignature, True))

                                            ' The output is the trimmed OuterXml as UTF-8,
                                            ' base64-encoded into strDaneWy.
                                            Dim arDaneBinIn() As Byte = System.Text.Encoding.UTF8.GetBytes(xmlDoc.OuterXml.Trim)

                                            _aapPodpisdane.strDaneWy = Convert.ToBase64String(arDaneBinIn)
                                            _aapPodpisdane.blnStatus = True
                                            _aapPodpisdane.intWynik = enuWynik.OK
                                        End If

                                        ' Clearing the flag after success ends the retry loop.
                                        blnDerCertNotImportedToRoot = False
                                    Catch ex As CryptographicException
                                        If ex.Message.Trim.ToUpper = "Nie można wbudować łańcucha certyfikatów do zaufanego urzędu głównego.".ToUpper OrElse ex.Message.Trim.ToUpper = "Wystąpił wewnętrzny błąd obsługi łańcucha certyfikatów.".ToUpper Then
                                            blnDerCertNotImportedToRoot = False

                                            MessageBox.Show("W systemie Windows nie zainstalowano certyfikatów nadrzędnych podpisu elektronicznego (powinny być dostarczone razem z podpisem elektronicznym)." & vbNewLine & vbNewLine & "Program appRennenexSign podejmie próbę instalacji brakujących certyfikatów. W przypadku pojawienia się komunikatów systemu Windows dotyczących zabezpieczeń komputera należy potwierdzić chęć modyfikacji zawartości magazynu certyfikatów.", "appRennenexSign", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                            If aapAplikacja.aapCertyfikatyNadrzedne.aafInstalujCertyfikatyUrzedow(fCertyfikat) Then
                                                blnDerCertNotImportedToRoot = True

                                                MessageBox.Show("Certyfikat nadrzędny został zainstalowany. Operacja podpisywania zostanie kontynuowana.", "appRennenexSign", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                            End If
                                        Else
                                            blnDerCertNotImportedToRoot = False

                                            Throw ex
                                        End If
                                    Catch ex As Exception
                                        Throw ex
                                    End Try
                                End While

                            ' Builds one XAdES signature whose references are the files in
                            ' colPliki, starting from the embedded asic-sig.xml template. Only the
                            ' signature XML is returned; nothing is zipped in this branch.
                            Case enuPodpiszTryb.XadesDetached
                                Dim blnDerCertNotImportedToRoot As Boolean = True

                                While blnDerCertNotImportedToRoot
                                    Try
                                        Dim strPlikiSciezka As String = _aapPodpisdane.strPlikiSciezka
                                        ' The reference URIs below are bare file names relative to
                                        ' this folder.
                                        Directory.SetCurrentDirectory(strPlikiSciezka)

                                        ' The template is copied into the signed folder under this
                                        ' name, and the copy is deleted again once the signature
                                        ' has been computed.
                                        Dim strTempPlikNazwa As String = strPlikiSciezka & IIf(Not strPlikiSciezka.EndsWith("\"), "\", "") & "podpis-signatures.xml"

                                        CryptoConfig.AddAlgorithm(GetType(RSAPKCS1SHA256SignatureDescription), "http://www.w3.org/2001/04/xmldsig-more#rsa-sha256")

                                        Try
                                            Dim objAssembly As Assembly = Assembly.GetExecutingAssembly
                                            ' Embedded resource names carry the assembly name as a
                                            ' prefix: an assembly named App gives
                                            ' "App.asic-sig.xml". A missing resource leaves
                                            ' objStream Nothing, the catch below absorbs the
                                            ' resulting error, and the Load that follows then
                                            ' fails.
                                            Dim strResource As String = objAssembly.GetName.Name & ".asic-sig.xml"
                                            Dim objStream As Stream = objAssembly.GetManifestResourceStream(strResource)

                                            Dim intBytes As Integer = Convert.ToInt32(objStream.Length)
                                            Dim arBinDat() As Byte = New Byte(intBytes - 1) {}
                                            ' A single Read call fills a buffer sized from the
                                            ' stream length.
                                            objStream.Read(arBinDat, 0, intBytes)

                                            objStream.Close()

                                            IO.File.WriteAllBytes(strTempPlikNazwa, arBinDat)
                                        Catch ex As Exception

                                        End Try

                                        Dim xDokument As New XmlDocument

                                        xDokument.PreserveWhitespace = True
                                        xDokument.Load(strTempPlikNazwa)

                                        'Inicjalizacja obiektu podpisu dla pierwszego podpisu
                                        Dim xadesSignedXml1 As New XadesSignedXml(True, xDokument)

                                        ' Ids here use "SIG-" plus the GUID without hyphens, in
                                        ' upper case: 1b4e28ba-2fa1-11d2-883f-0016d3cca427 becomes
                                        ' SIG-1B4E28BA2FA111D2883F0016D3CCA427.
                                        xadesSignedXml1.Signature.Id = "SIG-" + Guid.NewGuid().ToString.Replace("-", "").ToUpper


                                        Dim envelopedSignatureTransform As New XmlDsigEnvelopedSignatureTransform()

                                        'Dodanie wszystkich plików w katalogu
                                        Dim intCtrPliki As Integer = 1
                                        ' One reference is added per entry of colPliki, in order,
                                        ' with Ids Plik-1, Plik-2 and so on taken from
                                        ' intCtrPliki.
                                        For iFile As Integer = 0 To _aapPodpisdane.colPliki.Count - 1
                                            Dim xReference As New Reference()

                                            xReference.Uri = CStr(_aapPodpisdane.colPliki(iFile))

                                            ' Only names ending in .xml or .XML get exclusive
                                            ' canonicalization. Other files, including a
                                            ' mixed-case .Xml, are digested as raw bytes.
                                            If xReference.Uri.EndsWith(".xml") OrElse xReference.Uri.EndsWith(".XML") Then
                                                xReference.AddTransform(New XmlDsigExcC14NTransform())
                                            End If

                                            xReference.DigestMethod = "http://www.w3.org/2001/04/xmlenc#sha256"
                                            xReference.Id = "Plik-" & intCtrPliki
                                            xadesSignedXml1.AddReference(xReference)

                                            intCtrPliki += 1
                                        Next

                                        Dim oSignatureCSP As RSACryptoServiceProvider = Nothing

                                        Try
                                            oSignatureCSP = aafUpgradeCsp(CType(fCertyfikat.PrivateKey, System.Security.Cryptography.RSACryptoServiceProvider))

                                            If oSignatureCSP.KeySize = 1024 AndAlso oSignatureCSP.CspKeyContainerInfo.ProviderType = 24 Then
                                                oSignatureCSP = Nothing
                                            End If
                                        Catch ex As Exception

                                        End Try

                                        If Not IsNothing(oSignatureCSP) Then
                                            xadesSignedXml1.SigningKey = oSignatureCSP
                                        Else
                                            xadesSignedXml1.SigningKey = fCertyfikat.PrivateKey
                                        End If

                                        Dim keyinfoX As New KeyInfo
                                        keyinfoX.AddClause(New KeyInfoX509Data(fCertyfikat, X509IncludeOption.WholeChain))

                                        xadesSignedXml1.KeyInfo = keyinfoX

                                        Dim xadesObject As New XadesObject()
                                        ' Fixed Ids are used for the XAdES object and, after
                                        ' signing, for the SignatureValue.
                                        xadesObject.Id = "xadesObject-1"
                                        xadesObject.QualifyingProperties.Target = "#" + xadesSignedXml1.Signature.Id

                                        Dim xmlDoc As New XmlDocument()


                                        'Creating SigningCertificate element
                                        Dim xadesc As New Cert()
                                        xadesc.IssuerSerial.X509IssuerName = fCertyfikat.IssuerName.Name


                                        Dim store As X509Store = New X509Store(StoreName.Root, StoreLocation.CurrentUser)
                                        store.Open(OpenFlags.OpenExistingOnly)

                                        Dim kidDat As New KeyInfoX509Data()
                                        kidDat.AddIssuerSerial(fCertyfikat.IssuerName.Name, fCertyfikat.SerialNumber)


                                        Dim x509IssuerSerial As X509IssuerSerial = CType((kidDat.IssuerSerials(0)), X509IssuerSerial)
                                        Dim serialNumber As String = x509IssuerSerial.SerialNumber

                                        xadesc.IssuerSerial.X509SerialNumber = serialNumber

                                        xadesc.CertDigest.DigestMethod.Algorithm = "http://www.w3.org/2000/09/xmldsig#sha1"
                                        xadesc.CertDigest.DigestValue = fCertyfikat.GetCertHash()

                                        xadesObject.QualifyingProperties.SignedProperties.SignedSignatureProperties.SigningCertificate.CertCollection.Add(xadesc)

                                        xadesObject.QualifyingProperties.SignedProperties.SignedSignatureProperties.SignaturePolicyIdentifier.SignaturePolicyImplied = True
                                        'Set signing time
                                        Dim sTime As DateTime = New DateTime()
                                        sTime = clsNtp.aafGetNetworkTime

                                        If IsNothing(sTime) Then
                                            Throw New Exception("Pobranie aktualnego czasu z serwera NTP nie powiodło się. Połączenie z serwerami czasu urzędowego tempus1.gum.gov.pl lub tempus2.gum.gov.pl zostało zablokowane przez zapore sieciową lub wystąpił problem z siecią w Kancelarii.")
                                        Else
                                            xadesObject.QualifyingProperties.SignedProperties.SignedSignatureProperties.SigningTime = sTime

                                            'Add Xades object
                                            xadesSignedXml1.AddXadesObject(xadesObject)

                                            'Set canocalization method and signature method
                                            xadesSignedXml1.SignedInfo.CanonicalizationMethod = "http://www.w3.org/2001/10/xml-exc-c14n#"
                                            ' The canonicalization and signature methods match
                                            ' those of the enveloped RSA branch.
                                            xadesSignedXml1.SignedInfo.SignatureMethod = "http://www.w3.org/2001/04/xmldsig-more#rsa-sha256"

                                            xadesSignedXml1.ComputeSignature()
                                            xadesSignedXml1.SignatureValueId = "SigValue-1"

                                            Dim xadesSignature As XmlElement = xadesSignedXml1.GetXml()


                                            Dim tmpDoc As New XmlDocument()

                                            If System.IO.File.Exists(strTempPlikNazwa) Then
                                                ' The template file is removed before the output is
                                                ' produced, while xDokument still holds its content
                                                ' in memory.
                                                System.IO.File.Delete(strTempPlikNazwa)
                                            End If

                                            xDokument.DocumentElement.AppendChild(xDokument.ImportNode(xadesSignature, True))

                                            ' The template document with the signature appended
                                            ' becomes the base64 output, which the entry method
                                            ' returns through strPlikXmlPodpis.
                                            _aapPodpisdane.strDaneWy = System.Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(xDokument.OuterXml))
                                            aapAplikacja.aafWait(200)

                                            blnDerCertNotImportedToRoot = False
                                            _aapPodpisdane.blnStatus = True
                                            _aapPodpisdane.intWynik = enuWynik.OK
                                        End If
                                    Catch ex As Exception
                                        ' Any exception type is examined here. Messages matching
                                        ' one of the two chain-error texts trigger installation
                                        ' and a retry; all others are rethrown.
                                        If ex.Message.Trim.ToUpper = "Nie można zbudować łańcucha certyfikatów do zaufanego urzędu głównego.".ToUpper OrElse ex.Message.Trim.ToUpper = "Wystąpił wewnętrzny błąd obsługi łańcucha certyfikatów.".ToUpper Then
                                            blnDerCertNotImportedToRoot = False

                                            MessageBox.Show("W systemie Windows nie zainstalowano certyfikatów nadrzędnych podpisu elektronicznego (powinny być dostarczone razem z podpisem elektronicznym)." & vbNewLine & vbNewLine & "Program appRennenexSign podejmie próbę instalacji brakujących certyfikatów. W przypadku pojawienia się komunikatów systemu Windows dotyczących zabezpieczeń komputera należy potwierdzić chęć modyfikacji zawartości magazynu certyfikatów.", "appRennenexSign", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                            If aapAplikacja.aapCertyfikatyNadrzedne.aafInstalujCertyfikatyUrzedow(fCertyfikat) Then
                                                blnDerCertNotImportedToRoot = True

                                                MessageBox.Show("Certyfikat nadrzędny został zainstalowany. Operacja podpisywania zostanie kontynuowana.", "appRennenexSign", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                            End If
                                        Else
                                            blnDerCertNotImportedToRoot = False

                                            Throw ex
                                        End If
                                    End Try
                                End While

                            ' Signs every file at the top level of strPlikiSciezka with a XAdES
                            ' signature saved as META-INF\podpis-signatures.xml, adds a mimetype
                            ' file, and zips the folder into a temporary file.
                            Case enuPodpiszTryb.DsigDetached
                                Dim blnDerCertNotImportedToRoot As Boolean = True

                                While blnDerCertNotImportedToRoot
                                    Try
                                        Dim strTempSciezka As String = System.IO.Path.GetTempPath


                                        Dim strPlikiSciezka As String = _aapPodpisdane.strPlikiSciezka
                                        ' The current directory must be the signed folder because
                                        ' META-INF and the mimetype file are created through
                                        ' relative paths.
                                        Directory.SetCurrentDirectory(strPlikiSciezka)
                                        ' CreateDirectory does nothing when META-INF already
                                        ' exists, so a retry pass can run it again.
                                        System.IO.Directory.CreateDirectory("META-INF")
                                        Dim strTempPlikNazwa As String = strPlikiSciezka & IIf(Not strPlikiSciezka.EndsWith("\"), "\", "") & "META-INF\podpis-signatures.xml"

                                        CryptoConfig.AddAlgorithm(GetType(RSAPKCS1SHA256SignatureDescription), "http://www.w3.org/2001/04/xmldsig-more#rsa-sha256")

                                        Try
                                            Dim objAssembly As Assembly = Assembly.GetExecutingAssembly
                                            Dim strResource As String = objAssembly.GetName.Name & ".asic-sig.xml"
                                            Dim objStream As Stream = objAssembly.GetManifestResourceStream(strResource)

                                            Dim intBytes As Integer = Convert.ToInt32(objStream.Length)
                                            Dim arBinDat() As Byte = New Byte(intBytes - 1) {}
                                            objStream.Read(arBinDat, 0, intBytes)

                                            objStream.Close()

                                            IO.File.WriteAllBytes(strTempPlikNazwa, arBinDat)
                                        Catch ex As Exception

                                        End Try


                                        Dim xDokument As New XmlDocument

                                        xDokument.PreserveWhitespace = True
                                        xDokument.Load(strTempPlikNazwa)

                                        'Inicjalizacja obiektu podpisu dla pierwszego podpisu
                                        Dim xadesSignedXml1 As New XadesSignedXml(True, xDokument)

                                        xadesSignedXml1.Signature.Id = "SIG-" + Guid.NewGuid().ToString.Replace("-", "").ToUpper


                                        Dim envelopedSignatureTransform As New XmlDsigEnvelopedSignatureTransform()

                                        'Dodanie wszystkich plików w katalogu
                                        Dim intCtrPliki As Integer = 1

                                        ' GetFiles does not recurse, so META-INF and the template
                                        ' inside it are not signed. The mimetype file is written
                                        ' only after signing, so it is not referenced either.
                                        Dim dirList As String() = System.IO.Directory.GetFiles(strPlikiSciezka)
                                        For iFile As Integer = 0 To dirList.Count - 1
                                            Dim xReference As New Reference()

                                            ' Only the file name is used, so every reference is
                                            ' relative to the folder.
                                            xReference.Uri = System.IO.Path.GetFileName(dirList(iFile))

                                            If xReference.Uri.EndsWith(".xml") OrElse xReference.Uri.EndsWith(".XML") Then
                                                xReference.AddTransform(New XmlDsigExcC14NTransform())
                                            End If

                                            xReference.DigestMethod = "http://www.w3.org/2001/04/xmlenc#sha256"
                                            xReference.Id = "Plik-" & intCtrPliki
                                            xadesSignedXml1.AddReference(xReference)

                                            intCtrPliki += 1
                                        Next

                                        Dim oSignatureCSP As RSACryptoServiceProvider = Nothing

                                        Try
                                            oSignatureCSP = aafUpgradeCsp(CType(fCertyfikat.PrivateKey, System.Security.Cryptography.RSACryptoServiceProvider))

                                            If oSignatureCSP.KeySize = 1024 AndAlso oSignatureCSP.CspKeyContainerInfo.ProviderType = 24 Then
                                                oSignatureCSP = Nothing
                                            End If
                                        Catch ex As Exception

                                        End Try

                                        If Not IsNothing(oSignatureCSP) Then
                                            xadesSignedXml1.SigningKey = oSignatureCSP
                                        Else
                                            xadesSignedXml1.SigningKey = fCertyfikat.PrivateKey
                                        End If


                                        Dim keyinfoX As New KeyInfo
                                        keyinfoX.AddClause(New KeyInfoX509Data(fCertyfikat, X509IncludeOption.WholeChain))

                                        xadesSignedXml1.KeyInfo = keyinfoX

                                        Dim xadesObject As New XadesObject()
                                        xadesObject.Id = "xadesObject-1"
                                        xadesObject.QualifyingProperties.Target = "#" + xadesSignedXml1.Signature.Id

                                        Dim xmlDoc As New XmlDocument()


                                        'Creating SigningCertificate element
                                        Dim xadesc As New Cert()
                                        xadesc.IssuerSerial.X509IssuerName = fCertyfikat.IssuerName.Name

                                        Dim store As X509Store = New X509Store(StoreName.Root, StoreLocation.CurrentUser)
                                        store.Open(OpenFlags.OpenExistingOnly)

                                        Dim kidDat As New KeyInfoX509Data()
                                        kidDat.AddIssuerSerial(fCertyfikat.Issuer, fCertyfikat.SerialNumber)

                                        ' Only the serial is taken from kidDat, converted from hex
                                        ' to decimal.
                                        Dim x509IssuerSerial As X509IssuerSerial = CType((kidDat.IssuerSerials(0)), X509IssuerSerial)
                                        Dim serialNumber As String = x509IssuerSerial.SerialNumber

                                        xadesc.IssuerSerial.X509SerialNumber = serialNumber

                                        xadesc.CertDigest.DigestMethod.Algorithm = "http://www.w3.org/2000/09/xmldsig#sha1"
                                        xadesc.CertDigest.DigestValue = fCertyfikat.GetCertHash()

                                        xadesObject.QualifyingProperties.SignedProperties.SignedSignatureProperties.SigningCertificate.CertCollection.Add(xadesc)

                                        xadesObject.QualifyingProperties.SignedProperties.SignedSignatureProperties.SignaturePolicyIdentifier.SignaturePolicyImplied = True

                                        'Set signing time
                                        Dim sTime As DateTime = New DateTime()
                                        sTime = clsNtp.aafGetNetworkTime

                                        If IsNothing(sTime) Then
                                            Throw New Exception("Pobranie aktualnego czasu z serwera NTP nie powiodło się. Połączenie z serwerami czasu urzędowego tempus1.gum.gov.pl lub tempus2.gum.gov.pl zostało zablokowane przez zapore sieciową lub wystąpił problem z siecią w Kancelarii.")
                                        Else
                                            xadesObject.QualifyingProperties.SignedProperties.SignedSignatureProperties.SigningTime = sTime

                                            'Add Xades object
                                            xadesSignedXml1.AddXadesObject(xadesObject)

                                            'Set canocalization method and signature method
                                            xadesSignedXml1.SignedInfo.CanonicalizationMethod = "http://www.w3.org/2001/10/xml-exc-c14n#"
                                            xadesSignedXml1.SignedInfo.SignatureMethod = "http://www.w3.org/2001/04/xmldsig-more#rsa-sha256"

                                            xadesSignedXml1.ComputeSignature()
                                            xadesSignedXml1.SignatureValueId = "SigValue-1"

                                            Dim xadesSignature As XmlElement = xadesSignedXml1.GetXml()


                                            Dim tmpDoc As New XmlDocument()

                                            If System.IO.File.Exists(strTempPlikNazwa) Then
                                                System.IO.File.Delete(strTempPlikNazwa)
                                            End If

                                            xDokument.DocumentElement.AppendChild(xDokument.ImportNode(xadesSignature, True))

                                            ' The signed template is written back to its META-INF
                                            ' path, so the package contains the signature file.
                                            xDokument.Save(strTempPlikNazwa)

                                            ' Written through a relative path into the signed
                                            ' folder, which is still the current directory.
                                            My.Computer.FileSystem.WriteAllText("mimetype", "application/vnd.etsi.asic-e+zip", False)

                                            ' The current directory is moved back to the
                                            ' assembly's folder before zipping; a leading "file:\"
                                            ' is stripped first.
                                            Dim strBiezacy As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)
                                            If strBiezacy.StartsWith("file:\") Then
                                                strBiezacy = strBiezacy.Replace("file:\", "")
                                            End If

                                            System.IO.Directory.SetCurrentDirectory(strBiezacy)

                                            lblProces.Text = "Trwa pakowanie danych. Proszę czekać ..."
                                            Me.Refresh()

                                            ' GetTempFileName creates an empty file, which is
                                            ' deleted because CreateFromDirectory fails when the
                                            ' target already exists; only the unique name is kept.
                                            Dim strZipSciezka As String = System.IO.Path.GetTempFileName
                                            System.IO.File.Delete(strZipSciezka)

                                            ' The zip holds every file and subfolder of the signed
                                            ' folder, including META-INF and mimetype. The caller
                                            ' receives both the zip path and the folder path.
                                            System.IO.Compression.ZipFile.CreateFromDirectory(strPlikiSciezka, strZipSciezka)

                                            _aapPodpisdane.strPlikZipSciezka = strZipSciezka
                                            _aapPodpisdane.strFolderTempSciezka = strPlikiSciezka

                                            aapAplikacja.aafWait(200)

                                            blnDerCertNotImportedToRoot = False

                                            _aapPodpisdane.blnStatus = True
                                            _aapPodpisdane.intWynik = enuWynik.OK
                                        End If
                                    Catch ex As Exception
                                        If ex.Message.Trim.ToUpper = "Nie można wbudować łańcucha certyfikatów do zaufanego urzędu głównego.".ToUpper OrElse ex.Message.Trim.ToUpper = "Wystąpił wewnętrzny błąd obsługi łańcucha certyfikatów.".ToUpper Then
                                            blnDerCertNotImportedToRoot = False

                                            MessageBox.Show("W systemie Windows nie zainstalowano certyfikatów nadrzędnych podpisu elektronicznego (powinny być dostarczone razem z podpisem elektronicznym)." & vbNewLine & vbNewLine & "Program appRennenexSign podejmie próbę instalacji brakujących certyfikatów. W przypadku pojawienia się komunikatów systemu Windows dotyczących zabezpieczeń komputera należy potwierdzić chęć modyfikacji zawartości magazynu certyfikatów.", "appRennenexSign", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                            If aapAplikacja.aapCertyfikatyNadrzedne.aafInstalujCertyfikatyUrzedow(fCertyfikat) Then
                                                blnDerCertNotImportedToRoot = True

                                                MessageBox.Show("Certyfikat nadrzędny został zainstalowany. Operacja podpisywania zostanie kontynuowana.", "appRennenexSign", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                            End If
                                        Else
                                            blnDerCertNotImportedToRoot = False

                                            Throw ex
                                        End If
                                    End Try
                                End While

                        End Select
                    End If
                End If
            End If

        Catch ex As CryptographicException
            ' Cancellation is recognized by its exact message text and recorded as Anuluj, so the
            ' callers report Anuluj rather than Blad.
            If ex.Message.Trim.ToUpper = "Akcja została anulowana przez użytkownika.".ToUpper Then
                _aapPodpisdane.intWynik = enuWynik.Anuluj
            ElseIf ex.Message.Trim.ToUpper = "Nie można wbudować łańcucha certyfikatów do zaufanego urzędu głównego.".ToUpper OrElse ex.Message.Trim.ToUpper = "Wystąpił wewnętrzny błąd obsługi łańcucha certyfikatów.".ToUpper Then
                ' The user may choose to open a download page in the default browser; either way
                ' intWynik becomes Blad.
                If aafMessageBox("Wystąpił błąd podczas podpisywania danych podpisem elektronicznym.", "W systemie Windows nie zainstalowano certyfikatów nadrzędnych podpisu elektronicznego (powinny być dostarczone razem z podpisem elektronicznym).", "Czy chcesz pobrać i zainstalować brakujące certyfikaty ?", MessageBoxIcon.Exclamation, MessageBoxButtons.YesNo) = MsgBoxResult.Yes Then
                    System.Diagnostics.Process.Start("http://certyfikaty.example/instalacja")
                End If
                _aapPodpisdane.intWynik = enuWynik.Blad
            Else
                ' Other cryptographic errors only show a message, and intWynik keeps whatever
                ' value it already had.
                Beep()
                aafMessageBox("Wystąpił błąd podczas podpisywania danych podpisem elektronicznym.", "Sprawdź czytnik oraz umiejscowienie karty podpisu elektronicznego i spróbuj jeszcze raz ...", "Opis błędu: " & ex.Message, MessageBoxIcon.Error, MessageBoxButtons.OK)
            End If
        Catch ex As Exception
            ' Any other exception type, including those rethrown from the branches above, is
            ' recorded as Blad and reported through aafBlad.
            _aapPodpisdane.intWynik = enuWynik.Blad
            aafBlad(ex, 0, Me.Name, "aafPodpiszSzyfruj")
        End Try

        ' The click handler reads the same flag from _aapPodpisdane to decide whether to close the
        ' dialog.
        Return _aapPodpisdane.blnStatus
    End Function

    ''' <summary>
    ''' Opens a second RSACryptoServiceProvider on the same key container as privateKey, but with
    ''' provider type 24. UseExistingKey makes it fail instead of creating a new key when the
    ''' container cannot be found.
    ''' </summary>
    Private Shared Function aafUpgradeCsp(ByVal privateKey As RSACryptoServiceProvider) As RSACryptoServiceProvider
        Dim ci As CspKeyContainerInfo = privateKey.CspKeyContainerInfo
        Dim newRsa As RSACryptoServiceProvider

        ' Create a CspParameters object so we can modify HashAlgorithmOid
        ' Be sure to use ProviderType = 24 & the MS strong provider. I'm not
        ' sure if the call will fail if other CSPs are used.
        Dim csp As New CspParameters(24) ' PROV_RSA_AES

        csp.KeyContainerName = ci.KeyContainerName
        csp.KeyNumber = CInt(ci.KeyNumber)
        csp.Flags = CspProviderFlags.UseExistingKey

        ' The machine key store flag is carried over so the container is looked up in the same
        ' store as the original key.
        If ci.MachineKeyStore Then
            csp.Flags = csp.Flags Or CspProviderFlags.UseMachineKeyStore
        End If

        ' The original provider name is kept only when that provider is already type 24; otherwise
        ' the default provider for type 24 is used.
        If ci.ProviderType = 24 Then
            csp.ProviderName = ci.ProviderName
        End If

        ' Create the new RSACryptoServiceProvider w/advanced CSP
        newRsa = New RSACryptoServiceProvider(csp)

        Return newRsa
    End Function


#Region "Events -> KeyShortcuts"
    ''' <summary>
    ''' Escape closes the dialog as Cancel, so the caller gets Anuluj; returning True marks the key
    ''' as handled.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        Dim ret As Boolean = False

        Try
            Select Case keyData
                Case Keys.Escape
                    ret = True
                    DialogResult = Windows.Forms.DialogResult.Cancel
            End Select

        Catch ex As Exception
            aafBlad(ex, 0, Me.Name, "ProcessCmdKey")
        End Try

        Return ret
    End Function
#End Region

    ''' <summary>
    ''' Encodes each byte as two lower-case hex digits, so {&amp;H0A, &amp;HFF} gives "0aff".
    ''' aafFillCert upper-cases the result before comparing it.
    ''' </summary>
    Public Shared Function aafHexStringFromBytes(bytes As Byte()) As String
        Dim sb As New StringBuilder()

        For Each b As Byte In bytes
            Dim hex As String = b.ToString("x2")
            sb.Append(hex)
        Next

        Return sb.ToString()
    End Function

    Private Sub txtPin_TextChanged(sender As Object, e As EventArgs) Handles txtPin.TextChanged
        Try
            ' Enables the sign button only for exactly six trimmed characters that IsNumeric
            ' accepts: "123456" enables it, while "12345" or "1234567" disable it.
            If txtPin.Text.Trim.Length = 6 AndAlso IsNumeric(txtPin.Text.Trim) Then
                cbtPodpisz.Enabled = True
            Else
                cbtPodpisz.Enabled = False
            End If
        Catch ex As Exception
            aafBlad(ex, 0, Me.Name, "txtPin_TextChanged")
        End Try
    End Sub

    Private Sub lnkOprogramowanie_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkOprogramowanie.LinkClicked
        Try
            ' Opens an external web page through aafShell in a maximized window.
            aafShell("https://www.gov.pl/web/mswia/oprogramowanie-do-pobrania", "", "", False, ProcessWindowStyle.Maximized)
        Catch ex As Exception
            aafBlad(ex, 0, Me.Name, "lnkOprogramowanie_LinkClicked")
        End Try
    End Sub

    ''' <summary>
    ''' Stopping first keeps the tick from firing again. PerformClick then raises the cancel
    ''' button's click, which sets DialogResult to Cancel just like a user click.
    ''' </summary>
    Private Sub aapTimerTimeout_Tick(sender As Object, e As EventArgs) Handles aapTimerTimeout.Tick
        Try
            aapTimerTimeout.Stop()
            Me.cbtAnuluj.PerformClick()
        Catch ex As Exception
            aafBlad(ex, 0, Me.Name, "aapTimerTimeout_Tick")
        End Try
    End Sub
End Class
