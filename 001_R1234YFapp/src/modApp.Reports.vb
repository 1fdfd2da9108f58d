' Builds the result record of one air-conditioning service job in two forms: an XML results
' document saved to flash storage, and a semicolon-separated line appended to a report.
' app_ASANETObject_WriteResultDataFile builds the document in memory from shared customer, garage
' and service-job state. It adds sections according to the finished page and uses
' XmlAdd_MEAS_ASANET for every measurement element. app_AggiornaReport reads the same shared
' quantities, clamps and rescales some of them in place, and then composes the report line.
' Because of that in-place rewrite, calling it before the XML writer changes the values the XML
' records.
Imports System.IO
Imports System.Xml
Imports System.Runtime.InteropServices

Partial Module modApp

#Region "Variable"

#End Region

#Region "Public function"

    ''' <summary>
    ''' Assembles the whole result tree in memory and saves it only when the job order string holds
    ''' at least one slash. The page value picks which process sections follow the common header and
    ''' refrigerant block. The document is emptied at the end whether or not it was saved.
    ''' </summary>
    Public Sub app_ASANETObject_WriteResultDataFile(ByVal pagina As PAG)
        Dim aStrings(), aPartsOrdine() As String
        Dim XmlResultDoc As New System.Xml.XmlDocument
        Dim xmlnode As XmlNode
        Dim xmlelem As XmlElement
        Dim pDec As System.Xml.XmlDeclaration
        Dim uDevNumber As Integer
        Dim nVersion As Integer

        Dim root, Section, sezione, sezione1, SubSection As System.Xml.XmlNode
        Dim strResultfileName As String
        Dim TagText As String

        ' create XML declaration
        pDec = XmlResultDoc.CreateXmlDeclaration("1.0", "ISO-8859-1", String.Empty)
        ' The declaration is appended before any element because an XML declaration must be the
        ' first node of the document.
        XmlResultDoc.AppendChild(pDec)

        ' create the XML Script Node
        XmlResultDoc.AppendChild(XmlResultDoc.CreateComment("DOCTYPE RESULTS" & Chr(32) & "SYSTEM" & Chr(32) & Chr(34) & "awnres.dtd" & Chr(34)))

        ' create the XML Header Node
        xmlelem = XmlResultDoc.CreateElement("RESULTS")
        ' The attribute is created empty and then given its value by looking it up by name on the
        ' element.
        xmlelem.Attributes.Append(XmlResultDoc.CreateAttribute("VERSION"))
        xmlelem.Attributes("VERSION").Value = "5.0"
        root = XmlResultDoc.AppendChild(xmlelem)

        '' create the XML Head Node
        Section = root.AppendChild(XmlResultDoc.CreateElement("RESULTSHEADER"))

        ' create the XML Country Node
        sezione = Section.AppendChild(XmlResultDoc.CreateElement("COUNTRY"))
        sezione1 = sezione.AppendChild(XmlResultDoc.CreateElement("REGULATION"))
        ' Regulation and language are fixed values here, not read from configuration.
        sezione1.InnerText = "GERMAN"
        sezione1 = sezione.AppendChild(XmlResultDoc.CreateElement("LANGUAGE"))
        sezione1.InnerText = "GERMAN"

        ' create the XML Customer Node
        sezione = Section.AppendChild(XmlResultDoc.CreateElement("CUSTOMER"))
        sezione.AppendChild(XmlResultDoc.CreateComment("customer information"))
        sezione1 = sezione.AppendChild(XmlResultDoc.CreateElement("NAME"))
        ' gastrCliente is read by fixed index: 0 for NAME, 3 for REGISTRATION, 1 for MANUFACTURER,
        ' 2 for MODEL and 4 for ODOMETER.
        sezione1.InnerText = gastrCliente(0)

        ' create the XML Vehicle Node
        sezione = Section.AppendChild(XmlResultDoc.CreateElement("VEHICLE"))
        SubSection = sezione.AppendChild(XmlResultDoc.CreateElement("IDENT"))
        SubSection.AppendChild(XmlResultDoc.CreateComment("vehicle ident information"))
        sezione1 = SubSection.AppendChild(XmlResultDoc.CreateElement("REGISTRATION"))
        sezione1.InnerText = gastrCliente(3)
        sezione1 = SubSection.AppendChild(XmlResultDoc.CreateElement("MANUFACTURER"))
        sezione1.InnerText = gastrCliente(1)
        sezione1 = SubSection.AppendChild(XmlResultDoc.CreateElement("MODEL"))
        sezione1.InnerText = gastrCliente(2)

        ' other_data is split on semicolons and read by position: 7 is VIN, 8 is TYPE, 9 is
        ' EMISSIONCODE and 10 holds the keys. It must have at least eleven fields, or the index
        ' reads below throw IndexOutOfRangeException.
        aPartsOrdine = uAsanet.AsanetRunningService.other_data.Split(New Char() {";"c})
        sezione1 = SubSection.AppendChild(XmlResultDoc.CreateElement("TYPE"))
        sezione1.InnerText = aPartsOrdine(8)
        ' Field 10 is split on spaces. For example "ab cd" gives KEY2 "ab" and KEY3 "cd", and any
        ' further tokens are ignored. A single token adds neither key.
        aStrings = aPartsOrdine(10).Split(New Char() {" "c})
        If aStrings.Length > 1 Then
            sezione1 = SubSection.AppendChild(XmlResultDoc.CreateElement("KEY2"))
            sezione1.InnerText = aStrings(0)
            sezione1 = SubSection.AppendChild(XmlResultDoc.CreateElement("KEY3"))
            sezione1.InnerText = aStrings(1)
        End If
        sezione1 = SubSection.AppendChild(XmlResultDoc.CreateElement("VIN"))
        sezione1.InnerText = aPartsOrdine(7)
        sezione1 = SubSection.AppendChild(XmlResultDoc.CreateElement("EMISSIONCODE"))
        sezione1.InnerText = aPartsOrdine(9)

        ' create the XML Data Node
        SubSection = sezione.AppendChild(XmlResultDoc.CreateElement("DATA"))
        SubSection.AppendChild(XmlResultDoc.CreateComment("vehicle data"))
        sezione1 = SubSection.AppendChild(XmlResultDoc.CreateElement("ODOMETER"))
        sezione1.InnerText = gastrCliente(4)

        ' create the XML Workshop Node
        sezione = Section.AppendChild(XmlResultDoc.CreateElement("WORKSHOP"))
        sezione.AppendChild(XmlResultDoc.CreateComment("workshop information"))
        sezione1 = sezione.AppendChild(XmlResultDoc.CreateElement("NAME"))
        ' The workshop block takes indices 0 to 4 of gastrGarage in order: name, address, city,
        ' telephone and fax.
        sezione1.InnerText = gastrGarage(0)
        sezione1 = sezione.AppendChild(XmlResultDoc.CreateElement("ADDRESS"))
        sezione1.InnerText = gastrGarage(1)
        sezione1 = sezione.AppendChild(XmlResultDoc.CreateElement("CITY"))
        sezione1.InnerText = gastrGarage(2)
        sezione1 = sezione.AppendChild(XmlResultDoc.CreateElement("TEL"))
        sezione1.InnerText = gastrGarage(3)
        sezione1 = sezione.AppendChild(XmlResultDoc.CreateElement("FAX"))
        sezione1.InnerText = gastrGarage(4)

        '' create the XML RESULT Node with attributes 
        xmlnode = root.AppendChild(XmlResultDoc.CreateElement("RESULT"))
        xmlnode.Attributes.Append(XmlResultDoc.CreateAttribute("OBJECT"))
        ' Item(0) and Item(1) address the attributes by position, so they depend on OBJECT being
        ' appended before METHOD.
        xmlnode.Attributes.Item(0).Value = "AIRCONDITION"
        xmlnode.Attributes.Append(XmlResultDoc.CreateAttribute("METHOD"))
        xmlnode.Attributes.Item(1).Value = "DETAILED"
        ' create the XML RESULT TITLE Node
        xmlnode.AppendChild(XmlResultDoc.CreateElement("TITLE")).InnerText = "Klimaservice"
        ' create the XML RESULT, HEADER Node
        SubSection = xmlnode.AppendChild(XmlResultDoc.CreateElement("HEADER"))
        ' The return value becomes the parent of the MANUFACTURER, MODEL and VERSION children
        ' added below.
        sezione1 = XmlAdd_EQUIPMENT(XmlResultDoc, SubSection, "AIRCONDITION", "Klimaservicegerät")
        TagText = gauIni(2).Val
        ' An empty configured value is replaced by a built-in manufacturer text, so MANUFACTURER
        ' is never written empty.
        If TagText = "" Then
            TagText = "Contoso Climate Equipment"
        End If
        sezione1.AppendChild(XmlResultDoc.CreateElement("MANUFACTURER")).InnerText = TagText
        sezione1.AppendChild(XmlResultDoc.CreateElement("MODEL")).InnerText = gstrRelApp
        ' VERSION joins the two numbers left in nVersion and uDevNumber after this call; for
        ' example 3 and 12 give "3.12".
        app_GetProductVersion(nVersion, uDevNumber)
        sezione1.AppendChild(XmlResultDoc.CreateElement("VERSION")).InnerText =
            CStr(nVersion) & "." & CStr(uDevNumber)
        SubSection.AppendChild(XmlResultDoc.CreateElement("START_TEST")).InnerText =
            uAsanet.AsanetRunningService.ora_inizio_test
        SubSection.AppendChild(XmlResultDoc.CreateElement("END_TEST")).InnerText =
            uAsanet.AsanetRunningService.ora_fine_test
        Section = XmlAdd_SECTION(XmlResultDoc, xmlnode, "REFRIGERANT", "Kältemittel")
        ' The refrigerant identifier comes only from gblnRefrigerantType, and the measurement is
        ' marked with SOURCE "HAND".
        If gblnRefrigerantType Then
            XmlAdd_MEAS_ASANET(XmlResultDoc, Section, SubSection, sezione1, "REFRIGERANT_ID", "Kältemittel", "R1234yf", , "HAND")
        Else
            XmlAdd_MEAS_ASANET(XmlResultDoc, Section, SubSection, sezione1, "REFRIGERANT_ID", "Kältemittel", "R134a", , "HAND")
        End If
        sezione = Section.AppendChild(XmlResultDoc.CreateElement("SUMMARY"))
        ' Summary entries pass an empty value and only a RESULT attribute, so they produce an
        ' empty VALUE element carrying RESULT "1".
        XmlAdd_MEAS_ASANET(XmlResultDoc, sezione, SubSection, sezione1, "REFRIGERANT", "Ergebnis Kältemittel", "", "1")

        Select Case pagina
            Case PAG.RECUPERO
                Section = XmlAdd_SECTION(XmlResultDoc, xmlnode, "RECOVERY", "Rückgewinnung")
                XmlAdd_MEAS_ASANET(XmlResultDoc, Section, SubSection, sezione1, "REFRIGERANT", "Altkältemittel", app_ValVideo(DIMENSION.PESOK05, wRecupero.gsngRefrigeranteRecuperato, False), , , "Kg")
                ' Oil is stored in millilitres and written twice. The first value is in cubic
                ' metres with six decimals; the second, typed DISP, is whole millilitres. For
                ' example 250 gives "0.000250" m3 and "250" ml, with the current culture's decimal
                ' separator.
                XmlAdd_MEAS_ASANET(XmlResultDoc, Section, SubSection, sezione1, "OIL", "Altöl", String.Format("{0:F6}", wScaricoOlio.gsngOlioRecuperato / 1000000), , , "m3", , , , , , , String.Format("{0:F0}", wScaricoOlio.gsngOlioRecuperato), "DISP", "ml")
                sezione = Section.AppendChild(XmlResultDoc.CreateElement("SUMMARY"))
                XmlAdd_MEAS_ASANET(XmlResultDoc, sezione, SubSection, sezione1, "RECOVERY", "Ergebnis Rückgewinnung", "", "1")

            Case PAG.VUOTO
                Section = XmlAdd_SECTION(XmlResultDoc, xmlnode, "VACUUM", "Vakuum")
                ' The pump time is written twice: once through app_FormatXMLTime with type TIME,
                ' and once as whole minutes via CInt. CInt rounds halves to even, so 12.5 becomes
                ' 12 and 13.5 becomes 14.
                XmlAdd_MEAS_ASANET(XmlResultDoc, Section, SubSection, sezione1, "TIME", "Laufzeit Pumpe", app_FormatXMLTime(CStr(wVacuum.gsngTempoVuoto)), , , "TIME", , , , , , , CStr(CInt(wVacuum.gsngTempoVuoto)), "DISP", "min")
                sezione = Section.AppendChild(XmlResultDoc.CreateElement("SUMMARY"))
                XmlAdd_MEAS_ASANET(XmlResultDoc, sezione, SubSection, sezione1, "VACUUM", "Ergebnis Vakuum", "", "1")
                ' The leak-test section appears only when the test ran. A passed test writes
                ' RESULT "1" and a failed one writes "2".
                If wVacuum.gblnExecLeakTest Then
                    Section = XmlAdd_SECTION(XmlResultDoc, xmlnode, "LEAKTEST", "Lecktest")
                    If wVacuum.gblnEsitoLeakTest Then
                        XmlAdd_MEAS_ASANET(XmlResultDoc, Section, SubSection, sezione1, "LEAKTEST", "Ergebnis Lecktest", "", "1")
                    Else
                        XmlAdd_MEAS_ASANET(XmlResultDoc, Section, SubSection, sezione1, "LEAKTEST", "Ergebnis Lecktest", "", "2")
                    End If
                End If

            Case PAG.CARICA
                Section = XmlAdd_SECTION(XmlResultDoc, xmlnode, "CHARGE", "Wiederbefüllung")
                XmlAdd_MEAS_ASANET(XmlResultDoc, Section, SubSection, sezione1, "REFRIGERANT", "Neukältemittel", app_ValVideo(DIMENSION.PESOK05, wCarica.gsngRefrigeranteCaricato, False), , , "Kg")
                XmlAdd_MEAS_ASANET(XmlResultDoc, Section, SubSection, sezione1, "OIL", "Neuöl", String.Format("{0:F6}", wCarica.gsngOlioCaricato / 1000000), , , "m3", , , , , , , String.Format("{0:F0}", wCarica.gsngOlioCaricato), "DISP", "ml")
                ' Contrast medium uses five decimals instead of six, so small amounts lose
                ' precision in the m3 value. For example 12 ml gives "0.00001", while the DISP
                ' value keeps "12".
                XmlAdd_MEAS_ASANET(XmlResultDoc, Section, SubSection, sezione1, "CONTRAST_MEDIUM", "Zugesetztes Kontrastmittel", String.Format("{0:F5}", wCarica.gsngTraccianteCaricato / 1000000), , , "m3", , , , , , , String.Format("{0:F0}", wCarica.gsngTraccianteCaricato), "DISP", "ml")
                sezione = Section.AppendChild(XmlResultDoc.CreateElement("SUMMARY"))
                XmlAdd_MEAS_ASANET(XmlResultDoc, sezione, SubSection, sezione1, "CHARGE", "Ergebnis Wiederbefüllung", "", "1")

            ' The automatic cycle emits the recovery, vacuum, optional leak-test and charge
            ' sections in that order, each built exactly as on its own page.
            Case PAG.AUTOMATICA
                Section = XmlAdd_SECTION(XmlResultDoc, xmlnode, "RECOVERY", "Rückgewinnung")
                XmlAdd_MEAS_ASANET(XmlResultDoc, Section, SubSection, sezione1, "REFRIGERANT", "Altkältemittel", app_ValVideo(DIMENSION.PESOK05, wRecupero.gsngRefrigeranteRecuperato, False), , , "Kg")
                XmlAdd_MEAS_ASANET(XmlResultDoc, Section, SubSection, sezione1, "OIL", "Altöl", String.Format("{0:F6}", wScaricoOlio.gsngOlioRecuperato / 1000000), , , "m3", , , , , , , String.Format("{0:F0}", wScaricoOlio.gsngOlioRecuperato), "DISP", "ml")
                sezione = Section.AppendChild(XmlResultDoc.CreateElement("SUMMARY"))
                XmlAdd_MEAS_ASANET(XmlResultDoc, sezione, SubSection, sezione1, "RECOVERY", "Ergebnis Rückgewinnung", "", "1")
                Section = XmlAdd_SECTION(XmlResultDoc, xmlnode, "VACUUM", "Vakuum")
                XmlAdd_MEAS_ASANET(XmlResultDoc, Section, SubSection, sezione1, "TIME", "Laufzeit Pumpe", app_FormatXMLTime(CStr(wVacuum.gsngTempoVuoto)), , , "TIME", , , , , , , CStr(CInt(wVacuum.gsngTempoVuoto)), "DISP", "min")
                sezione = Section.AppendChild(XmlResultDoc.CreateElement("SUMMARY"))
                XmlAdd_MEAS_ASANET(XmlResultDoc, sezione, SubSection, sezione1, "VACUUM", "Ergebnis Vakuum", "", "1")
                If wVacuum.gblnExecLeakTest Then
                    Section = XmlAdd_SECTION(XmlResultDoc, xmlnode, "LEAKTEST", "Lecktest")
                    If wVacuum.gblnEsitoLeakTest Then
                        XmlAdd_MEAS_ASANET(XmlResultDoc, Section, SubSection, sezione1, "LEAKTEST", "Ergebnis Lecktest", "", "1")
                    Else
                        XmlAdd_MEAS_ASANET(XmlResultDoc, Section, SubSection, sezione1, "LEAKTEST", "Ergebnis Lecktest", "", "2")
                    End If
                End If

                Section = XmlAdd_SECTION(XmlResultDoc, xmlnode, "CHARGE", "Wiederbefüllung")
                XmlAdd_MEAS_ASANET(XmlResultDoc, Section, SubSection, sezione1, "REFRIGERANT", "Neukältemittel", app_ValVideo(DIMENSION.PESOK05, wCarica.gsngRefrigeranteCaricato, False), , , "Kg")
                XmlAdd_MEAS_ASANET(XmlResultDoc, Section, SubSection, sezione1, "OIL", "Neuöl", String.Format("{0:F6}", wCarica.gsngOlioCaricato / 1000000), , , "m3", , , , , , , String.Format("{0:F0}", wCarica.gsngOlioCaricato), "DISP", "ml")
                XmlAdd_MEAS_ASANET(XmlResultDoc, Section, SubSection, sezione1, "CONTRAST_MEDIUM", "Zugesetztes Kontrastmittel", String.Format("{0:F5}", wCarica.gsngTraccianteCaricato / 1000000), , , "m3", , , , , , , String.Format("{0:F0}", wCarica.gsngTraccianteCaricato), "DISP", "ml")
                sezione = Section.AppendChild(XmlResultDoc.CreateElement("SUMMARY"))
                XmlAdd_MEAS_ASANET(XmlResultDoc, sezione, SubSection, sezione1, "CHARGE", "Ergebnis Wiederbefüllung", "", "1")

            Case PAG.FLUSHING
                Section = XmlAdd_SECTION(XmlResultDoc, xmlnode, "FLUSHING", "Spülung")
                ' Flushing reuses the vacuum pump time and the recovered-oil amount from the
                ' vacuum and oil-drain state.
                XmlAdd_MEAS_ASANET(XmlResultDoc, Section, SubSection, sezione1, "TIME", "Laufzeit Pumpe", app_FormatXMLTime(CStr(wVacuum.gsngTempoVuoto)), , , "TIME", , , , , , , CStr(CInt(wVacuum.gsngTempoVuoto)), "DISP", "min")
                XmlAdd_MEAS_ASANET(XmlResultDoc, Section, SubSection, sezione1, "OIL", "Altöl", String.Format("{0:F6}", wScaricoOlio.gsngOlioRecuperato / 1000000), , , "m3", , , , , , , String.Format("{0:F0}", wScaricoOlio.gsngOlioRecuperato), "DISP", "ml")

                ' Each of the four steps reads its own slot 0 to 3 of
                ' gsngRefrigeranteCaricatoFlush, so that array must hold at least four entries.
                sezione = XmlAdd_STEP(XmlResultDoc, Section, "1", "NO", "1. Spülung")
                XmlAdd_MEAS_ASANET(XmlResultDoc, sezione, SubSection, sezione1, "REFRIGERANT", "Neukältemittel", app_ValVideo(DIMENSION.PESOK05, wFlush.gsngRefrigeranteCaricatoFlush(0), False), , , "Kg")

                sezione = XmlAdd_STEP(XmlResultDoc, Section, "2", "NO", "2. Spülung")
                XmlAdd_MEAS_ASANET(XmlResultDoc, sezione, SubSection, sezione1, "REFRIGERANT", "Neukältemittel", app_ValVideo(DIMENSION.PESOK05, wFlush.gsngRefrigeranteCaricatoFlush(1), False), , , "Kg")

                sezione = XmlAdd_STEP(XmlResultDoc, Section, "3", "NO", "3. Spülung")
                XmlAdd_MEAS_ASANET(XmlResultDoc, sezione, SubSection, sezione1, "REFRIGERANT", "Neukältemittel", app_ValVideo(DIMENSION.PESOK05, wFlush.gsngRefrigeranteCaricatoFlush(2), False), , , "Kg")

                sezione = XmlAdd_STEP(XmlResultDoc, Section, "4", "NO", "4. Spülung")
                XmlAdd_MEAS_ASANET(XmlResultDoc, sezione, SubSection, sezione1, "REFRIGERANT", "Neukältemittel", app_ValVideo(DIMENSION.PESOK05, wFlush.gsngRefrigeranteCaricatoFlush(3), False), , , "Kg")

                sezione = Section.AppendChild(XmlResultDoc.CreateElement("SUMMARY"))
                XmlAdd_MEAS_ASANET(XmlResultDoc, sezione, SubSection, sezione1, "FLUSHING", "Ergebnis Spülung", "", "1")

                If wVacuum.gblnExecLeakTest Then
                    Section = XmlAdd_SECTION(XmlResultDoc, xmlnode, "LEAKTEST", "Lecktest")
                    If wVacuum.gblnEsitoLeakTest Then
                        XmlAdd_MEAS_ASANET(XmlResultDoc, Section, SubSection, sezione1, "LEAKTEST", "Ergebnis Lecktest", "", "1")
                    Else
                        XmlAdd_MEAS_ASANET(XmlResultDoc, Section, SubSection, sezione1, "LEAKTEST", "Ergebnis Lecktest", "", "2")
                    End If
                End If

        End Select


        ' The file name comes from the first two slash-separated parts of the order. For example
        ' "A/B" with a passed or skipped leak test gives "\NANDFlash\AC\A_B_Y_AsanetResult.xml".
        ' Any later parts are ignored, and an order with no slash writes no file.
        aPartsOrdine = (uAsanet.AsanetRunningService.ordine.Split(New Char() {"/"c}))
        If aPartsOrdine.Length > 1 Then

            Dim goodresult As String = "Y"
            ' The flag becomes "N" only when the leak test was run and failed; if the test was not
            ' run, the result stays "Y".
            If wVacuum.gblnExecLeakTest And Not wVacuum.gblnEsitoLeakTest Then
                goodresult = "N"
            End If

            strResultfileName = ("\NANDFlash\AC\" & aPartsOrdine(0) & "_" & aPartsOrdine(1) & "_" & goodresult & "_AsanetResult.xml")
            ' Any earlier file with the same name is removed first, so each save starts from an
            ' empty file.
            If File.Exists(strResultfileName) Then
                File.Delete(strResultfileName)
            End If
            Dim FileXml As New XmlTextWriter(strResultfileName, System.Text.Encoding.UTF8)
            ' Saving through the writer with indented formatting produces a UTF-8 file. Closing it
            ' flushes the content to storage.
            FileXml.Formatting = Formatting.Indented
            XmlResultDoc.Save(FileXml)
            FileXml.Close()
        End If
        ' Clearing the document releases the tree built for this job, whether or not a file was
        ' written.
        XmlResultDoc.RemoveAll()
    End Sub

    ''' <summary>
    ''' Appends one MEAS element to Section. The sezione and sezione1 parameters are passed ByVal
    ''' and used only as local work variables, so the caller's variables are unchanged. Because VB
    ''' compares strings with Nothing as if they were empty, each optional argument passed as "" is
    ''' treated the same as one left out.
    ''' </summary>
    Private Sub XmlAdd_MEAS_ASANET(ByRef XmlResultDoc As System.Xml.XmlDocument, ByVal Section As System.Xml.XmlNode, ByVal sezione As System.Xml.XmlNode, ByVal sezione1 As System.Xml.XmlNode, ByVal sObject As String, ByVal sTitle As String,
                              Optional ByVal sValue As String = Nothing, Optional ByVal sResult As String = Nothing, Optional ByVal sSource As String = Nothing, Optional ByVal sUnit As String = Nothing, Optional ByVal sLowLim As String = Nothing, Optional ByVal sHighLim As String = Nothing, Optional ByVal sType As String = Nothing, Optional ByVal sComment As String = Nothing, Optional ByVal sTitleAttributeName As String = Nothing, Optional ByVal sTitleAttributeValue As String = Nothing, Optional ByVal sValue2 As String = Nothing, Optional ByVal sType2 As String = Nothing, Optional ByVal sUnit2 As String = Nothing)

        ' The optional comment goes directly before the MEAS element under the same parent.
        If sComment <> Nothing Then Section.AppendChild(XmlResultDoc.CreateComment(sComment))
        sezione = Section.AppendChild(XmlResultDoc.CreateElement("MEAS"))
        sezione.Attributes.Append(XmlResultDoc.CreateAttribute("OBJECT"))
        ' The new attribute is always the last one, so Count - 1 selects the attribute just
        ' appended.
        sezione.Attributes.Item(sezione.Attributes.Count - 1).Value = sObject

        ' A caller-named extra attribute is added only when its name is given; its value may still
        ' be empty.
        If sTitleAttributeName <> Nothing Then
            sezione.Attributes.Append(XmlResultDoc.CreateAttribute(sTitleAttributeName))
            sezione.Attributes.Item(sezione.Attributes.Count - 1).Value = sTitleAttributeValue
        End If

        If sTitle <> Nothing Then sezione.AppendChild(XmlResultDoc.CreateElement("TITLE")).InnerText = sTitle
        sezione1 = XmlResultDoc.CreateElement("VALUE")

        ' Setting InnerText on an attribute sets its value. The attributes appear in a fixed
        ' order: TYPE, RESULT, SOURCE, UNIT, LOWLIM1, HIGHLIM1.
        If sType <> Nothing Then sezione1.Attributes.Append(XmlResultDoc.CreateAttribute("TYPE")).InnerText = sType
        If sResult <> Nothing Then sezione1.Attributes.Append(XmlResultDoc.CreateAttribute("RESULT")).InnerText = sResult
        If sSource <> Nothing Then sezione1.Attributes.Append(XmlResultDoc.CreateAttribute("SOURCE")).InnerText = sSource
        If sUnit <> Nothing Then sezione1.Attributes.Append(XmlResultDoc.CreateAttribute("UNIT")).InnerText = sUnit
        If sLowLim <> Nothing Then sezione1.Attributes.Append(XmlResultDoc.CreateAttribute("LOWLIM1")).InnerText = sLowLim
        If sHighLim <> Nothing Then sezione1.Attributes.Append(XmlResultDoc.CreateAttribute("HIGHLIM1")).InnerText = sHighLim
        ' The first VALUE element is always appended, even when sValue is empty, as in the summary
        ' entries.
        sezione.AppendChild(sezione1).InnerText = sValue

        ' The second VALUE element depends only on sUnit2. A caller giving sValue2 without a unit
        ' gets no second value.
        If sUnit2 <> Nothing Then
            sezione1 = XmlResultDoc.CreateElement("VALUE")
            sezione1.Attributes.Append(XmlResultDoc.CreateAttribute("UNIT")).InnerText = sUnit2
            If sType2 <> Nothing Then sezione1.Attributes.Append(XmlResultDoc.CreateAttribute("TYPE")).InnerText = sType2
            sezione.AppendChild(sezione1).InnerText = sValue2
        End If

    End Sub

    ''' <summary>
    ''' Appends one report line for the finished page and always returns 0. It clamps negative
    ''' quantities to zero in the shared state and may divide charged or recovered refrigerant by
    ''' 1000. After a user abort with no refrigerant moved, it leaves without writing a line.
    ''' </summary>
    Public Function app_AggiornaReport(ByVal quale As PAG, Optional ByVal blnUserAbort As Boolean = False) As Integer

        Dim Kgs As Single, Vols As Single, RowFixed As String, RowVariable As String

        Dim RowFixedPrec As String

        RowFixedPrec = ""
        RowVariable = ""
        app_AggiornaReport = 0

        Dim DESC_SIDE As String
        Dim BALANCE As String
        Dim STRIKE_PRICE As String
        If (gUnitConfiguration = UNITCONFIGRATION.WELRATIX) And gstrMsgAlarm <> "" Then
            ' In the alarm case the stored alarm date replaces the current date and time fields.
            ' Semicolons inside the customer fields are changed to commas so they cannot shift the
            ' report columns.
            RowFixedPrec = gstrSerialNumber & ";" & gstrDateAlarm _
               & Replace(gastrCliente(1), ";", ",") & ";" & Replace(gastrCliente(2), ";", ",") & ";" & Replace(gastrCliente(3), ";", ",") & ";" & Replace(gastrCliente(4), ";", ",")
        Else
            ' "00" is only a minimum width, so the year keeps all its digits while month, day,
            ' hour and minute are padded to two. The time has no seconds.
            RowFixedPrec = gstrSerialNumber & ";" & String.Format("{0:00}/{1:00}/{2:00}", Now.Year, Now.Month, Now.Day) & ";" & String.Format("{0:00}:{1:00}", Now.Hour, Now.Minute) & ";" _
               & Replace(gastrCliente(1), ";", ",") & ";" & Replace(gastrCliente(2), ";", ",") & ";" & Replace(gastrCliente(3), ";", ",") & ";" & Replace(gastrCliente(4), ";", ",")
        End If

        ' cautelativo
        If wRecupero.gsngRefrigeranteRecuperato < 0 Then wRecupero.gsngRefrigeranteRecuperato = 0
        ' The clamping runs before the abort check, so a negative total counts as zero there and
        ' an aborted job with no refrigerant writes nothing.
        If wCarica.gsngRefrigeranteCaricato < 0 Then wCarica.gsngRefrigeranteCaricato = 0
        If blnUserAbort Then
            ' In the automatic cycle, an aborted job is dropped only when both recovered and
            ' charged refrigerant are zero.
            If quale = PAG.RECUPERO And wRecupero.gsngRefrigeranteRecuperato = 0 Then Exit Function
            If quale = PAG.CARICA And wCarica.gsngRefrigeranteCaricato = 0 Then Exit Function
            If quale = PAG.AUTOMATICA And (wCarica.gsngRefrigeranteCaricato = 0 And wRecupero.gsngRefrigeranteRecuperato = 0) Then Exit Function
        End If

        ' Kgs is filled by this read and used below as the upper bound for the refrigerant
        ' weights.
        io_GetData(TYPEDATA.VALUE, 21, Kgs, Vols)
        ' A weight above Kgs is divided by 1000; for example 850 with Kgs at 20 becomes 0.85. This
        ' changes the shared value that the XML writer also reads.
        If wCarica.gsngRefrigeranteCaricato > Kgs Then wCarica.gsngRefrigeranteCaricato = wCarica.gsngRefrigeranteCaricato / 1000
        If wRecupero.gsngRefrigeranteRecuperato > Kgs Then wRecupero.gsngRefrigeranteRecuperato = wRecupero.gsngRefrigeranteRecuperato / 1000 ' conversione kg/gr pesata errata
        If wScaricoOlio.gsngOlioRecuperato < 0 Then wScaricoOlio.gsngOlioRecuperato = 0
        If wCarica.gsngOlioCaricato < 0 Then wCarica.gsngOlioCaricato = 0
        If wVacuum.gsngTempoVuoto < 0 Then wVacuum.gsngTempoVuoto = 0

        ' Each case fills the same five columns after a leading separator: recovered refrigerant,
        ' charged refrigerant, recovered oil, charged oil and pump time. The empty columns keep
        ' every quantity in its own position. Pages not listed leave RowVariable empty, so their
        ' line has fewer columns.
        Select Case quale
            Case PAG.RECUPERO
                ' For example, 0.85 recovered and 12 ml of oil give ";0.850;;12;;". Weights use
                ' three decimals and millilitres use none.
                RowVariable = ";" & String.Format("{0:F3}", wRecupero.gsngRefrigeranteRecuperato) & ";;" & String.Format("{0:F0}", wScaricoOlio.gsngOlioRecuperato) & ";;"
            Case PAG.VUOTO
                RowVariable = ";;;;;" & String.Format("{0:F0}", wVacuum.gsngTempoVuoto)
            Case PAG.FLUSHING
                RowVariable = ";;;" & String.Format("{0:F0}", wScaricoOlio.gsngOlioRecuperato) & ";;" & String.Format("{0:F0}", wVacuum.gsngTempoVuoto)
            Case PAG.CARICA
                RowVariable = ";;" & String.Format("{0:F3}", wCarica.gsngRefrigeranteCaricato) & ";;" & String.Format("{0:F0}", wCarica.gsngOlioCaricato) & ";"
            Case PAG.SCA
                RowVariable = (";;;" & String.Format("{0:F0}", wScaricoOlio.gsngOlioRecuperato)) + ";;"
            Case PAG.AUTOMATICA
                RowVariable = ";" & String.Format("{0:F3}", wRecupero.gsngRefrigeranteRecuperato) & ";" & String.Format("{0:F3}", wCarica.gsngRefrigeranteCaricato) & ";" & String.Format("{0:F0}", wScaricoOlio.gsngOlioRecuperato) & ";" & String.Format("{0:F0}", wCarica.gsngOlioCaricato) & ";" & String.Format("{0:F0}", wVacuum.gsngTempoVuoto)
        End Select

        ' The column after the quantities is "1" or "0" according to gblnRefrigerantType.
        DESC_SIDE = IIf(gblnRefrigerantType, "1", "0")
        RowFixed = ""
        ' The extra columns are written only for these two configurations. For every other
        ' configuration the line ends at DESC_SIDE.
        If (gUnitConfiguration = UNITCONFIGRATION.WELRATIX) Or (gUnitConfiguration = UNITCONFIGRATION.DALRODEX_VALROFEN) Then
            STRIKE_PRICE = ""
            BALANCE = ""
            Select Case quale
                Case PAG.CARICA, PAG.AUTOMATICA
                    ' BALANCE is filled only when contrast medium was charged. STRIKE_PRICE holds
                    ' the oil type only for the charge and automatic pages; on other pages both
                    ' stay as empty columns.
                    If wCarica.gsngTraccianteCaricato > 0 Then
                        BALANCE = String.Format("{0:F3}", wCarica.gsngTraccianteCaricato)
                    End If
                    STRIKE_PRICE = IIf(gblnOilType, "POE", "PAG")
            End Select
            RowFixed = ";" & STRIKE_PRICE & ";" & BALANCE & ";" & gstrOperatore & ";" & gastrCliente(5) & ";" & gstrMsgAlarm
        End If
        ' The finished line is prefix, quantity columns, refrigerant flag and optional extra
        ' columns, passed as one string with no line terminator added here.
        AppendLineInReport(RowFixedPrec & RowVariable & ";" & DESC_SIDE & RowFixed)


    End Function

#End Region

End Module
