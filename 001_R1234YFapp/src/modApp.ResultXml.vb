' Builds the output files for the service unit: it picks a printer code page from the language,
' writes a four-line unit info text file, reads six customer and vehicle fields from a text file,
' and saves an XML result document for an air-conditioning service. The result writer reads shared
' globals: customer and garage arrays, test times, and the values held by the recovery, vacuum,
' charge, oil and flush modules. Those values must be set before it runs. It assembles the XML
' through XmlAdd_SECTION, XmlAdd_STEP and XmlAdd_MEAS, and XmlAdd_EQUIPMENT, which builds on
' XmlAddElement. Each section hangs off the single RESULT element.
Option Strict Off
Option Explicit On

Imports Microsoft.WindowsCE.Forms
Imports System.Xml
Imports System.Text
Imports System.IO
Imports StoreDataModule

Partial Module modApp

    ''' <summary>
    ''' Maps the current language gidLngg to a printer code page, stores it in the shared gCodePage,
    ''' and returns whatever eacPrnSelectPrinterCodePage reports for that page. Several Central
    ''' European languages share the literal page 45, and any language not listed falls back to page
    ''' 16.
    ''' </summary>
    Public Function app_VerifyAndProgramPrinter_mPLUS2() As Integer
        Select Case gidLngg

            Case LNGG.BG, LNGG.RU
                gCodePage = CODEPAGE.TABLE_46_UTF_Cyrillic_from_Russian
            Case LNGG.TK
                gCodePage = CODEPAGE.TABLE_48_UTF_Turkish
            Case LNGG.CZ, LNGG.SL, LNGG.CR, LNGG.HU, LNGG.PL, LNGG.RO
                gCodePage = 45
            Case LNGG.GR
                gCodePage = CODEPAGE.TABLE_47_UTF_Greek
            Case LNGG.CN
                gCodePage = CODEPAGE.TABLE_100_UTF_Simplified_Chinese
            Case LNGG.KO
                gCodePage = CODEPAGE.TABLE_101_UTF_Korean
            Case LNGG.JP
                gCodePage = CODEPAGE.TABLE_103_UTF_Japanese_kana
            Case Else
                gCodePage = 16
        End Select
        ' gCodePage is assigned before the call, so code that reads it later sees the page just
        ' requested, whatever the call returns.
        app_VerifyAndProgramPrinter_mPLUS2 = eacPrnSelectPrinterCodePage(gCodePage)
    End Function

    Public Sub app_WriteInfoUnitFile()
        Dim strUnitVer As String
        Dim strFWOS As String

        ' The single-line If/Else runs the folder check only when the file is absent. If the file
        ' exists, its folder exists too, so deleting the file is enough before CreateText.
        If File.Exists("\Server\unitinfo.txt") Then File.Delete("\Server\unitinfo.txt") Else If Not Directory.Exists("\Server\") Then Directory.CreateDirectory("\Server\")
        Dim objStreamWriter As StreamWriter
        objStreamWriter = File.CreateText("\Server\unitinfo.txt")
        objStreamWriter.WriteLine(gstrSerialNumber)

        'VERSIONE SO
        If File.Exists(NF_OSTIMESTAMP) Then
            Dim lstr() As String = Nothing
            strFWOS = ""
            Dim TotLines As Integer = app_ReadTextFileInLines(NF_OSTIMESTAMP, lstr)
            If TotLines > 0 Then
                For i As Integer = 0 To TotLines - 1
                    ' Each OS timestamp line loses its trailing spaces and gets one space
                    ' appended. So "CE 6.0  " and "build 12" become "CE 6.0 build 12 ", and the
                    ' TrimEnd after the loop drops the last separator.
                    strFWOS = strFWOS & lstr(i).TrimEnd(" ") & " "
                Next
                strFWOS = strFWOS.TrimEnd(" ")
            End If
            ' If the timestamp file exists but yields no lines, an empty line is still written, so
            ' the driver and app versions keep their line positions.
            objStreamWriter.WriteLine(strFWOS)
        Else
            objStreamWriter.WriteLine("OSVERSIONERROR")
        End If

        Dim strDriverVersion As String = ""

        ' Whatever string io_IoUtility leaves in strDriverVersion becomes the third line of the
        ' file.
        io_IoUtility(IOUTILITY.DEVICEVERSION, strDriverVersion, 1, 1, 1)
        objStreamWriter.WriteLine(strDriverVersion)

        'VERSIONE APP
        Dim iMajor As Integer
        Dim strMinor As String = ""

        strUnitVer = app_GetProductVersion(iMajor, strMinor)
        ' The numeric suffix is appended only when both parts are usable. A returned name with
        ' major 2 and minor "15" becomes "<name> 2.15", while a major of -1 or an empty minor
        ' leaves the returned string as it is.
        If iMajor > -1 And strMinor <> "" Then
            strUnitVer = strUnitVer & " " & iMajor & "." & strMinor
        End If

        objStreamWriter.WriteLine(strUnitVer)
        ' The file's contents are complete on disk only once the writer is closed here.
        objStreamWriter.Close()
    End Sub

    ''' <summary>
    ''' Fills six ByRef outputs from the first six lines of \Server\TaskIXTEVIODetails.txt, in the
    ''' order name, make, model, plate, odometer, VIN. If the file is absent, the outputs keep the
    ''' values the caller passed in.
    ''' </summary>
    Public Sub app_GetTaskIXTEVIODetails(ByRef customer_Name As String, ByRef auto_Make As String, ByRef auto_Model As String, ByRef auto_Plate As String, ByRef auto_Odometer As String, ByRef auto_VIN As String)

        'TaskIXTEVIODetails:
        'Customer_Name
        'Vehicle_Make
        'Vehicle_Model
        'Vehicle_Plate
        'Vehicle_Odometer
        'Vehicle_VIN

        Try

            If File.Exists("\Server\TaskIXTEVIODetails.txt") Then
                Dim lstr() As String = Nothing
                Dim TotLines As Integer = app_ReadTextFileInLines("\Server\TaskIXTEVIODetails.txt", lstr)
                ' IIf evaluates both branches and returns Object. With Option Strict Off the
                ' result is converted back to String, and a Nothing line becomes an empty string.
                customer_Name = IIf(lstr(0) IsNot Nothing, lstr(0), "")
                auto_Make = IIf(lstr(1) IsNot Nothing, lstr(1), "")
                auto_Model = IIf(lstr(2) IsNot Nothing, lstr(2), "")
                auto_Plate = IIf(lstr(3) IsNot Nothing, lstr(3), "")
                auto_Odometer = IIf(lstr(4) IsNot Nothing, lstr(4), "")
                auto_VIN = IIf(lstr(5) IsNot Nothing, lstr(5), "")
            End If
        Catch

            ' Any exception from reading or indexing the lines ends here as an alarm message. The
            ' outputs are assigned one by one, so those set before the failing line keep their new
            ' values.
            app_MsgBox(True, MSGBOXTYP.ALARM, "IXTEVIO Details file reading error", 5000, False, "")

        End Try

    End Sub


    ''' <summary>
    ''' Builds RESULTS (VERSION 5.0) with a RESULTSHEADER and one AIRCONDITION RESULT, then saves it
    ''' as ResultIXTEVIO.xml. The REFRIGERANT section is always written. pagina selects the sections
    ''' after it, and any other value adds none.
    ''' </summary>
    Public Sub app_IXTEVIOObject_WriteResultDataFile(pagina As PAG)
        ' The document is built entirely in memory and written only at the end, so an exception
        ' before the save leaves any earlier ResultIXTEVIO.xml in place.
        Dim XmlResultDoc As New XmlDocument
        Dim ElementXR As XmlElement

        Dim XmlDecl As XmlDeclaration
        Dim xmlDoc As XmlNode
        Dim xmlRESULT As XmlNode
        Dim xmlResultHeader As XmlNode
        Dim xmlNodeTemp As XmlNode
        Dim xmlVehicle As XmlNode
        Dim xmlSection As XmlNode
        Dim xmlWorkShop As XmlNode
        Dim xmlEquip As XmlNode
        Dim xmlSummary As XmlNode
        Dim xmlMeas As XmlNode

        Dim strver As String
        Dim iMajor As Integer

        Try
            'creazione elemento radice root
            XmlDecl = XmlResultDoc.CreateXmlDeclaration("1.0", "ISO-8859-1", String.Empty)
            XmlResultDoc.AppendChild(XmlDecl)
            ' The DOCTYPE text is stored as a comment, so readers see the DTD name, but no
            ' DocumentType node is created and no DTD is resolved.
            XmlResultDoc.AppendChild(XmlResultDoc.CreateComment("DOCTYPE RESULTS SYSTEM ""awnres.dtd"""))

            ElementXR = XmlResultDoc.CreateElement("RESULTS")
            ElementXR.Attributes.Append(XmlResultDoc.CreateAttribute("VERSION"))
            ElementXR.Attributes("VERSION").Value = "5.0"

            ' xmlRESULT is the root element. RESULTSHEADER and then RESULT are appended to it, so
            ' the header always comes first in the output.
            xmlRESULT = XmlResultDoc.AppendChild(ElementXR)
            'creazione elemento RESULTSHEADER
            xmlResultHeader = xmlRESULT.AppendChild(XmlResultDoc.CreateElement("RESULTSHEADER"))
            xmlNodeTemp = xmlResultHeader.AppendChild(XmlResultDoc.CreateElement("COUNTRY"))
            xmlNodeTemp.AppendChild(XmlResultDoc.CreateElement("REGULATION")).InnerText = "GERMAN"
            ' The enum member name is used as text, so LNGG.CZ gives "CZ".
            xmlNodeTemp.AppendChild(XmlResultDoc.CreateElement("LANGUAGE")).InnerText = gidLngg.ToString().ToUpper

            xmlNodeTemp = xmlResultHeader.AppendChild(XmlResultDoc.CreateElement("CUSTOMER"))
            xmlNodeTemp.AppendChild(XmlResultDoc.CreateComment("customer information"))
            ' gastrCliente is indexed as 0 name, 1 make, 2 model, 3 plate, 4 odometer, the same
            ' order as the outputs of app_GetTaskIXTEVIODetails.
            xmlNodeTemp.AppendChild(XmlResultDoc.CreateElement("NAME")).InnerText = gastrCliente(0)

            xmlNodeTemp = xmlResultHeader.AppendChild(XmlResultDoc.CreateElement("VEHICLE"))

            'DATI IDENT
            xmlVehicle = xmlNodeTemp.AppendChild(XmlResultDoc.CreateElement("IDENT"))
            xmlVehicle.AppendChild(XmlResultDoc.CreateComment("vehicle ident information"))
            ' Indices 3, 1, 2 are taken out of array order so the elements follow the
            ' REGISTRATION, MANUFACTURER, MODEL order in the XML.
            xmlVehicle.AppendChild(XmlResultDoc.CreateElement("REGISTRATION")).InnerText = gastrCliente(3)
            xmlVehicle.AppendChild(XmlResultDoc.CreateElement("MANUFACTURER")).InnerText = gastrCliente(1)
            xmlVehicle.AppendChild(XmlResultDoc.CreateElement("MODEL")).InnerText = gastrCliente(2)
            'DATI ODOMETER
            xmlVehicle = xmlNodeTemp.AppendChild(XmlResultDoc.CreateElement("DATA"))
            xmlVehicle.AppendChild(XmlResultDoc.CreateComment("vehicle data"))
            xmlVehicle.AppendChild(XmlResultDoc.CreateElement("ODOMETER")).InnerText = gastrCliente(4)

            'Dati Garage
            xmlWorkShop = xmlResultHeader.AppendChild(XmlResultDoc.CreateElement("WORKSHOP"))
            xmlWorkShop.AppendChild(XmlResultDoc.CreateComment("workshop information"))
            ' gastrGarage is read as 0 name, 1 address, 2 city, 3 telephone, 4 fax.
            xmlWorkShop.AppendChild(XmlResultDoc.CreateElement("NAME")).InnerText = gastrGarage(0)
            xmlWorkShop.AppendChild(XmlResultDoc.CreateElement("ADDRESS")).InnerText = gastrGarage(1)
            xmlWorkShop.AppendChild(XmlResultDoc.CreateElement("CITY")).InnerText = gastrGarage(2)
            xmlWorkShop.AppendChild(XmlResultDoc.CreateElement("TEL")).InnerText = gastrGarage(3)
            xmlWorkShop.AppendChild(XmlResultDoc.CreateElement("FAX")).InnerText = gastrGarage(4)

            ' ElementXR is the same node as xmlRESULT, so RESULT becomes the root's second child,
            ' next to RESULTSHEADER. xmlDoc then serves as the parent of every SECTION below.
            xmlDoc = ElementXR.AppendChild(XmlResultDoc.CreateElement("RESULT"))
            xmlDoc.Attributes.Append(XmlResultDoc.CreateAttribute("OBJECT"))
            xmlDoc.Attributes("OBJECT").Value = "AIRCONDITION"
            xmlDoc.Attributes.Append(XmlResultDoc.CreateAttribute("METHOD"))
            xmlDoc.Attributes("METHOD").Value = "DETAILED"
            xmlDoc.AppendChild(XmlResultDoc.CreateElement("TITLE")).InnerText = lng_Gets(IDS.AC_Service)

            '++++++++++++++++++           P E R F O R M A N C E          +++++++++++++++++++++++++++

            xmlNodeTemp = xmlDoc.AppendChild(XmlResultDoc.CreateElement("HEADER"))

            'NODO AirConEquipment
            xmlEquip = XmlAdd_EQUIPMENT(XmlResultDoc, xmlNodeTemp, "AIRCONDITION", lng_Gets(IDS.AC_Service_Station))

            'dati macchina:
            Dim stringa As String = gauIni(2).Val
            ' An empty ini value is replaced by a fixed manufacturer string, so MANUFACTURER is
            ' never written empty.
            If stringa = "" Then 'safety control
                stringa = "IXDALIN Automotive Service Solutions"
            End If
            xmlEquip.AppendChild(XmlResultDoc.CreateElement("MANUFACTURER")).InnerText = stringa
            xmlEquip.AppendChild(XmlResultDoc.CreateElement("MODEL")).InnerText = gstrRelApp
            strver = ""
            ' Only the ByRef parts are used here and the returned string is discarded, so major 3
            ' with minor "07" gives VERSION "3.07".
            app_GetProductVersion(iMajor, strver)
            xmlEquip.AppendChild(XmlResultDoc.CreateElement("VERSION")).InnerText = iMajor & "." & strver
            ' The test start and end times come from IXTEVIORunningService and go into HEADER
            ' after EQUIPMENT, so they must be filled before this method is called.
            xmlNodeTemp.AppendChild(XmlResultDoc.CreateElement("START_TEST")).InnerText = IXTEVIORunningService.ora_inizio_test
            xmlNodeTemp.AppendChild(XmlResultDoc.CreateElement("END_TEST")).InnerText = IXTEVIORunningService.ora_fine_test

            ' The REFRIGERANT section is written for every pagina, before the page-specific
            ' sections.
            xmlSection = XmlAdd_SECTION(XmlResultDoc, xmlDoc, "REFRIGERANT", lng_Gets(IDS.Refrigerante), Nothing, Nothing, Nothing, Nothing)
            ' True writes HFO-1234yf and False writes R134a. Both carry SOURCE="HAND" and no
            ' RESULT attribute.
            If gblnRefrigerantType Then
                'refrigerante
                XmlAdd_MEAS(XmlResultDoc, xmlSection, xmlNodeTemp, xmlEquip, "REFRIGERANT_ID", lng_Gets(IDS.Refrigerante), "HFO-1234yf", Nothing, "HAND")

            Else
                XmlAdd_MEAS(XmlResultDoc, xmlSection, xmlNodeTemp, xmlEquip, "REFRIGERANT_ID", lng_Gets(IDS.Refrigerante), "R134a", Nothing, "HAND")
            End If

            ' Each section closes with a SUMMARY holding one MEAS whose VALUE is empty and whose
            ' RESULT is "1".
            xmlSummary = xmlSection.AppendChild(XmlResultDoc.CreateElement("SUMMARY"))
            XmlAdd_MEAS(XmlResultDoc, xmlSummary, xmlNodeTemp, xmlEquip, "REFRIGERANT", lng_Gets(IDS.AC_Refrigerant_Result), "", "1")

            ' Only these five pages add sections. AUTOMATICA repeats the recovery, vacuum, leak
            ' test and charge blocks in that order.
            Select Case pagina
                Case PAG.RECUPERO
                    xmlSection = XmlAdd_SECTION(XmlResultDoc, xmlDoc, "RECOVERY", lng_Gets(IDS.Recupero), Nothing, Nothing, Nothing, Nothing)
                    ' The amount is formatted with three decimals in the current culture, so 0.8
                    ' becomes "0.800" with UNIT="Kg".
                    XmlAdd_MEAS(XmlResultDoc, xmlSection, xmlNodeTemp, xmlEquip, "REFRIGERANT", lng_Gets(IDS.Refrigerant_recovered), String.Format("{0:F3}", wRecupero.gsngRefrigeranteRecuperato), , , "Kg")
                    ' The six blank positional slots skip sLowLim through sTitleAttributeValue, so
                    ' the last three arguments land on sValue2, sType2 and sUnit2. For 150 ml this
                    ' writes "0.000150" in m3, plus a second VALUE "150" with UNIT ml and TYPE
                    ' DISP.
                    XmlAdd_MEAS(XmlResultDoc, xmlSection, xmlNodeTemp, xmlEquip, "OIL", lng_Gets(IDS.Olio_scaricato), String.Format("{0:F6}", wScaricoOlio.gsngOlioRecuperato / 1000000), , , "m3", , , , , , , String.Format("{0:F0}", wScaricoOlio.gsngOlioRecuperato), "DISP", "ml")
                    xmlSummary = xmlSection.AppendChild(XmlResultDoc.CreateElement("SUMMARY"))
                    XmlAdd_MEAS(XmlResultDoc, xmlSummary, xmlNodeTemp, xmlEquip, "RECOVERY", lng_Gets(IDS.Esito_recupero), "", "1")

                Case PAG.VUOTO
                    xmlSection = XmlAdd_SECTION(XmlResultDoc, xmlDoc, "VACUUM", lng_Gets(IDS.Vuoto), Nothing, Nothing, Nothing, Nothing)
                    ' The first VALUE carries UNIT="TIME". CInt rounds half to even before the
                    ' multiply by 60, so 12.5 becomes 12 and then "720", and 15 gives "900". Under
                    ' Option Strict Off the Integer is converted to the sValue2 string implicitly.
                    XmlAdd_MEAS(XmlResultDoc, xmlSection, xmlNodeTemp, xmlEquip, "TIME", lng_Gets(IDS.Vacuum_Run_Time), app_FormatXMLTime(wVacuum.gsngTempoVuoto), , , "TIME", , , , , , , CInt(wVacuum.gsngTempoVuoto) * 60, "DISP", "s")
                    xmlSummary = xmlSection.AppendChild(XmlResultDoc.CreateElement("SUMMARY"))
                    XmlAdd_MEAS(XmlResultDoc, xmlSummary, xmlNodeTemp, xmlEquip, "VACUUM", lng_Gets(IDS.Esito_vuoto), "", "1")
                    ' The leak test section appears only when the test ran. Its RESULT is "1" when
                    ' it passed and "2" when it failed.
                    If wVacuum.gblnExecLeakTest Then
                        xmlSection = XmlAdd_SECTION(XmlResultDoc, xmlDoc, "LEAKTEST", lng_Gets(IDS.Test_tenuta), Nothing, Nothing, Nothing, Nothing)
                        If wVacuum.gblnEsitoLeakTest Then
                            XmlAdd_MEAS(XmlResultDoc, xmlSection, xmlNodeTemp, xmlEquip, "LEAKTEST", lng_Gets(IDS.Esito_Leak_Test), "", "1")
                        Else
                            XmlAdd_MEAS(XmlResultDoc, xmlSection, xmlNodeTemp, xmlEquip, "LEAKTEST", lng_Gets(IDS.Esito_Leak_Test), "", "2")
                        End If
                    End If

                Case PAG.CARICA
                    xmlSection = XmlAdd_SECTION(XmlResultDoc, xmlDoc, "CHARGE", lng_Gets(IDS.Carica), Nothing, Nothing, Nothing, Nothing)
                    XmlAdd_MEAS(XmlResultDoc, xmlSection, xmlNodeTemp, xmlEquip, "REFRIGERANT", lng_Gets(IDS.Refrigerant_charged), String.Format("{0:F3}", wCarica.gsngRefrigeranteCaricato), , , "Kg")
                    XmlAdd_MEAS(XmlResultDoc, xmlSection, xmlNodeTemp, xmlEquip, "OIL", lng_Gets(IDS.Olio_caricato), String.Format("{0:F6}", wCarica.gsngOlioCaricato / 1000000), , , "m3", , , , , , , String.Format("{0:F0}", wCarica.gsngOlioCaricato), "DISP", "ml")
                    ' The tracer volume keeps five decimals, one fewer than the oil volume, and
                    ' its second VALUE is again whole millilitres.
                    XmlAdd_MEAS(XmlResultDoc, xmlSection, xmlNodeTemp, xmlEquip, "CONTRAST_MEDIUM", lng_Gets(IDS.Tracciante), String.Format("{0:F5}", wCarica.gsngTraccianteCaricato / 1000000), , , "m3", , , , , , , String.Format("{0:F0}", wCarica.gsngTraccianteCaricato), "DISP", "ml")
                    xmlSummary = xmlSection.AppendChild(XmlResultDoc.CreateElement("SUMMARY"))
                    XmlAdd_MEAS(XmlResultDoc, xmlSummary, xmlNodeTemp, xmlEquip, "CHARGE", lng_Gets(IDS.Esito_carica), "", "1")

                ' Uses the same globals as the RECOVERY, VACUUM and CHARGE cases, so all phase
                ' modules must hold their final values before this page is written.
                Case PAG.AUTOMATICA
                    'add recupero
                    xmlSection = XmlAdd_SECTION(XmlResultDoc, xmlDoc, "RECOVERY", lng_Gets(IDS.Recupero), Nothing, Nothing, Nothing, Nothing)
                    XmlAdd_MEAS(XmlResultDoc, xmlSection, xmlNodeTemp, xmlEquip, "REFRIGERANT", lng_Gets(IDS.Refrigerant_recovered), String.Format("{0:F3}", wRecupero.gsngRefrigeranteRecuperato), , , "Kg")
                    XmlAdd_MEAS(XmlResultDoc, xmlSection, xmlNodeTemp, xmlEquip, "OIL", lng_Gets(IDS.Olio_scaricato), String.Format("{0:F6}", wScaricoOlio.gsngOlioRecuperato / 1000000), , , "m3", , , , , , , String.Format("{0:F0}", wScaricoOlio.gsngOlioRecuperato), "DISP", "ml")
                    xmlSummary = xmlSection.AppendChild(XmlResultDoc.CreateElement("SUMMARY"))
                    XmlAdd_MEAS(XmlResultDoc, xmlSummary, xmlNodeTemp, xmlEquip, "RECOVERY", lng_Gets(IDS.Esito_recupero), "", "1")

                    'add vacuum
                    xmlSection = XmlAdd_SECTION(XmlResultDoc, xmlDoc, "VACUUM", lng_Gets(IDS.Vuoto), Nothing, Nothing, Nothing, Nothing)
                    XmlAdd_MEAS(XmlResultDoc, xmlSection, xmlNodeTemp, xmlEquip, "TIME", lng_Gets(IDS.Tempo_di_vuoto), app_FormatXMLTime(wVacuum.gsngTempoVuoto), , , "TIME", , , , , , , CInt(wVacuum.gsngTempoVuoto) * 60, "DISP", "s")
                    xmlSummary = xmlSection.AppendChild(XmlResultDoc.CreateElement("SUMMARY"))
                    XmlAdd_MEAS(XmlResultDoc, xmlSummary, xmlNodeTemp, xmlEquip, "VACUUM", lng_Gets(IDS.Esito_vuoto), "", "1")
                    If wVacuum.gblnExecLeakTest Then
                        xmlSection = XmlAdd_SECTION(XmlResultDoc, xmlDoc, "LEAKTEST", lng_Gets(IDS.Test_tenuta), Nothing, Nothing, Nothing, Nothing)
                        If wVacuum.gblnEsitoLeakTest Then
                            XmlAdd_MEAS(XmlResultDoc, xmlSection, xmlNodeTemp, xmlEquip, "LEAKTEST", lng_Gets(IDS.Esito_Leak_Test), "", "1")
                        Else
                            XmlAdd_MEAS(XmlResultDoc, xmlSection, xmlNodeTemp, xmlEquip, "LEAKTEST", lng_Gets(IDS.Esito_Leak_Test), "", "2")
                        End If
                    End If


                    'add carica
                    xmlSection = XmlAdd_SECTION(XmlResultDoc, xmlDoc, "CHARGE", lng_Gets(IDS.Carica), Nothing, Nothing, Nothing, Nothing)
                    XmlAdd_MEAS(XmlResultDoc, xmlSection, xmlNodeTemp, xmlEquip, "REFRIGERANT", lng_Gets(IDS.Refrigerant_charged), String.Format("{0:F3}", wCarica.gsngRefrigeranteCaricato), , , "Kg")
                    XmlAdd_MEAS(XmlResultDoc, xmlSection, xmlNodeTemp, xmlEquip, "OIL", lng_Gets(IDS.Olio_caricato), String.Format("{0:F6}", wCarica.gsngOlioCaricato / 1000000), , , "m3", , , , , , , String.Format("{0:F0}", wCarica.gsngOlioCaricato), "DISP", "ml")
                    XmlAdd_MEAS(XmlResultDoc, xmlSection, xmlNodeTemp, xmlEquip, "CONTRAST_MEDIUM", lng_Gets(IDS.Tracciante), String.Format("{0:F5}", wCarica.gsngTraccianteCaricato / 1000000), , , "m3", , , , , , , String.Format("{0:F0}", wCarica.gsngTraccianteCaricato), "DISP", "ml")
                    xmlSummary = xmlSection.AppendChild(XmlResultDoc.CreateElement("SUMMARY"))
                    XmlAdd_MEAS(XmlResultDoc, xmlSummary, xmlNodeTemp, xmlEquip, "CHARGE", lng_Gets(IDS.Esito_carica), "", "1")

                Case PAG.FLUSHING
                    xmlSection = XmlAdd_SECTION(XmlResultDoc, xmlDoc, "FLUSHING", lng_Gets(IDS.Flushing), Nothing, Nothing, Nothing, Nothing)
                    ' COUNT is the fixed text "3", matching the three STEP nodes added below.
                    XmlAdd_MEAS(XmlResultDoc, xmlSection, xmlNodeTemp, xmlEquip, "COUNT", lng_Gets(IDS.AC_Flushing_Cycles), "3")
                    XmlAdd_MEAS(XmlResultDoc, xmlSection, xmlNodeTemp, xmlEquip, "TIME", lng_Gets(IDS.Tempo_di_vuoto), app_FormatXMLTime(wVacuum.gsngTempoVuoto), , , "TIME", , , , , , , CInt(wVacuum.gsngTempoVuoto) * 60, "DISP", "s")
                    XmlAdd_MEAS(XmlResultDoc, xmlSection, xmlNodeTemp, xmlEquip, "OIL", lng_Gets(IDS.Olio_caricato), String.Format("{0:F6}", wScaricoOlio.gsngOlioRecuperato / 1000000), , , "m3", , , , , , , String.Format("{0:F0}", wScaricoOlio.gsngOlioRecuperato), "DISP", "ml")

                    ' XmlAdd_STEP returns the node that holds that step's MEAS. Steps 1 to 3 read
                    ' elements 0 to 2 of gsngRefrigeranteCaricatoFlush and are titled "1. ", "2. "
                    ' and "3. " before the localized text.
                    xmlMeas = XmlAdd_STEP(XmlResultDoc, xmlSection, "1", "NO", "1. " + lng_Gets(IDS.Flushing), Nothing, Nothing, Nothing, Nothing)
                    XmlAdd_MEAS(XmlResultDoc, xmlMeas, xmlNodeTemp, xmlEquip, "REFRIGERANT", lng_Gets(IDS.Refrigerant_charged), String.Format("{0:F3}", wFlush.gsngRefrigeranteCaricatoFlush(0)), , , "Kg")
                    xmlMeas = XmlAdd_STEP(XmlResultDoc, xmlSection, "2", "NO", "2. " + lng_Gets(IDS.Flushing), Nothing, Nothing, Nothing, Nothing)
                    XmlAdd_MEAS(XmlResultDoc, xmlMeas, xmlNodeTemp, xmlEquip, "REFRIGERANT", lng_Gets(IDS.Refrigerant_charged), String.Format("{0:F3}", wFlush.gsngRefrigeranteCaricatoFlush(1)), , , "Kg")
                    xmlMeas = XmlAdd_STEP(XmlResultDoc, xmlSection, "3", "NO", "3. " + lng_Gets(IDS.Flushing), Nothing, Nothing, Nothing, Nothing)
                    XmlAdd_MEAS(XmlResultDoc, xmlMeas, xmlNodeTemp, xmlEquip, "REFRIGERANT", lng_Gets(IDS.Refrigerant_charged), String.Format("{0:F3}", wFlush.gsngRefrigeranteCaricatoFlush(2)), , , "Kg")
                    xmlSummary = xmlSection.AppendChild(XmlResultDoc.CreateElement("SUMMARY"))
                    XmlAdd_MEAS(XmlResultDoc, xmlSummary, xmlNodeTemp, xmlEquip, "FLUSHING", lng_Gets(IDS.Esito_flushing), "", "1")
                    If wVacuum.gblnExecLeakTest Then
                        xmlSection = XmlAdd_SECTION(XmlResultDoc, xmlDoc, "LEAKTEST", lng_Gets(IDS.Test_tenuta), Nothing, Nothing, Nothing, Nothing)
                        If wVacuum.gblnEsitoLeakTest Then
                            XmlAdd_MEAS(XmlResultDoc, xmlSection, xmlNodeTemp, xmlEquip, "LEAKTEST", lng_Gets(IDS.Esito_Leak_Test), "", "1")
                        Else
                            XmlAdd_MEAS(XmlResultDoc, xmlSection, xmlNodeTemp, xmlEquip, "LEAKTEST", lng_Gets(IDS.Esito_Leak_Test), "", "2")
                        End If

                    End If
            End Select

            'salvataggio su file
            Dim leakTestResult As String = "Y"
            If wVacuum.gblnExecLeakTest And Not wVacuum.gblnEsitoLeakTest Then
                leakTestResult = "N"
            End If

            Dim strAbsolftPathResult As String = "\NANDFlash\ac\ResultIXTEVIO.xml"

            ' Any existing result file is deleted before the new one is written, and
            ' Application.DoEvents processes pending messages between the delete and the file
            ' creation.
            If File.Exists(strAbsolftPathResult) Then
                File.Delete(strAbsolftPathResult)
                Application.DoEvents()
            End If

            ' The byte encoding comes from this UTF8 writer, and Indented formatting puts each
            ' element on its own line.
            Dim xmltw As New XmlTextWriter(strAbsolftPathResult, System.Text.Encoding.UTF8)
            xmltw.Formatting = System.Xml.Formatting.Indented

            XmlResultDoc.Save(xmltw)

            xmltw.Close()

            ' Empties the in-memory document once its contents are saved.
            XmlResultDoc.RemoveAll()

        Catch

            ' Any exception while building or saving ends here with a plain message box and no
            ' result file written.
            MessageBox.Show("Niente file Result")

        End Try


    End Sub

    ''' <summary>
    ''' Appends one MEAS with an OBJECT attribute, an optional extra attribute, a TITLE, and a VALUE
    ''' with optional attributes, and optionally a second VALUE. sezione and sezione1 are ByVal and
    ''' reused as scratch variables, so the xmlNodeTemp and xmlEquip that callers pass are neither
    ''' used nor changed.
    ''' </summary>
    Private Sub XmlAdd_MEAS(ByRef XmlResultDoc As XmlDocument, ByVal Section As XmlNode, ByVal sezione As XmlNode, ByVal sezione1 As XmlNode, ByVal sObject As String, ByVal sTitle As String, Optional ByVal sValue As String = Nothing, Optional ByVal sResult As String = Nothing, Optional ByVal sSource As String = Nothing, Optional ByVal sUnit As String = Nothing, Optional ByVal sLowLim As String = Nothing, Optional ByVal sHighLim As String = Nothing, Optional ByVal sType As String = Nothing, Optional ByVal sComment As String = Nothing, Optional ByVal sTitleAttributeName As String = Nothing, Optional ByVal sTitleAttributeValue As String = Nothing, Optional ByVal sValue2 As String = Nothing, Optional ByVal sType2 As String = Nothing, Optional ByVal sUnit2 As String = Nothing)

        ' Comparing a String with Nothing treats Nothing and "" alike, so an empty string skips
        ' this optional part just like an omitted argument. The same holds for every check below.
        If sComment <> Nothing Then Section.AppendChild(XmlResultDoc.CreateComment(sComment))

        sezione = Section.AppendChild(XmlResultDoc.CreateElement("MEAS"))
        sezione.Attributes.Append(XmlResultDoc.CreateAttribute("OBJECT"))
        sezione.Attributes("OBJECT").Value = sObject

        If sTitleAttributeName <> Nothing Then
            sezione.Attributes.Append(XmlResultDoc.CreateAttribute(sTitleAttributeName))
            sezione.Attributes(sTitleAttributeName).Value = sTitleAttributeValue
        End If

        If sTitle <> Nothing Then sezione.AppendChild(XmlResultDoc.CreateElement("TITLE")).InnerText = sTitle

        ' VALUE is created detached so that its attributes can be added before it is appended and
        ' given its text.
        sezione1 = XmlResultDoc.CreateElement("VALUE")

        If sType <> Nothing Then sezione1.Attributes.Append(XmlResultDoc.CreateAttribute("TYPE")).InnerText = sType
        ' Attributes appear in the order TYPE, RESULT, SOURCE, UNIT, LOWLIM1, HIGHLIM1, and only
        ' for arguments that are not empty.
        If sResult <> Nothing Then sezione1.Attributes.Append(XmlResultDoc.CreateAttribute("RESULT")).InnerText = sResult
        If sSource <> Nothing Then sezione1.Attributes.Append(XmlResultDoc.CreateAttribute("SOURCE")).InnerText = sSource
        If sUnit <> Nothing Then sezione1.Attributes.Append(XmlResultDoc.CreateAttribute("UNIT")).InnerText = sUnit
        If sLowLim <> Nothing Then sezione1.Attributes.Append(XmlResultDoc.CreateAttribute("LOWLIM1")).InnerText = sLowLim
        If sHighLim <> Nothing Then sezione1.Attributes.Append(XmlResultDoc.CreateAttribute("HIGHLIM1")).InnerText = sHighLim

        ' For summary rows sValue is "", which gives an empty VALUE element that carries only its
        ' attributes.
        sezione.AppendChild(sezione1).InnerText = sValue

        ' The second VALUE is added only when sUnit2 is given. It always carries UNIT, and TYPE
        ' only when sType2 is not empty.
        If sUnit2 <> Nothing Then
            sezione1 = XmlResultDoc.CreateElement("VALUE")
            sezione1.Attributes.Append(XmlResultDoc.CreateAttribute("UNIT")).InnerText = sUnit2
            If sType2 <> Nothing Then sezione1.Attributes.Append(XmlResultDoc.CreateAttribute("TYPE")).InnerText = sType2
            sezione.AppendChild(sezione1).InnerText = sValue2
        End If
    End Sub

    ''' <summary>
    ''' Optional comments are appended to Result as siblings placed before the new element. The
    ''' element then gets the naming attribute, a TITLE child and an optional second attribute, and
    ''' is returned so callers can add children to it.
    ''' </summary>
    Private Function XmlAddElement(ByRef XmlResultDoc As XmlDocument, ByVal Result As XmlNode, ByVal sName As String, ByVal sNameAttrib As String, ByVal sAttrib As String, ByVal sTitle As String, Optional ByVal sTitleAttributeName As String = Nothing, Optional ByVal sTitleAttributeValue As String = Nothing, Optional ByVal sComment As String = Nothing, Optional ByVal sComment2 As String = Nothing) As XmlNode
        If sComment <> Nothing Then Result.AppendChild(XmlResultDoc.CreateComment(sComment))
        If sComment2 <> Nothing Then Result.AppendChild(XmlResultDoc.CreateComment(sComment2))
        Dim Node As XmlNode = Result.AppendChild(XmlResultDoc.CreateElement(sName))

        Node.Attributes.Append(XmlResultDoc.CreateAttribute(sNameAttrib))
        Node.Attributes(sNameAttrib).Value = sAttrib

        Node.AppendChild(XmlResultDoc.CreateElement("TITLE")).InnerText = sTitle

        If sTitleAttributeName <> Nothing Then
            Node.Attributes.Append(XmlResultDoc.CreateAttribute(sTitleAttributeName))
            Node.Attributes(sTitleAttributeName).Value = sTitleAttributeValue

        End If

        Return Node
    End Function

    ''' <summary>
    ''' Fixes the element name to EQUIPMENT and the naming attribute to TYPE, passing the other
    ''' arguments straight through to XmlAddElement.
    ''' </summary>
    Private Function XmlAdd_EQUIPMENT(ByRef XmlResultDoc As XmlDocument, ByVal Result As XmlNode, ByVal sType As String, ByVal sTitle As String, Optional ByVal sTitleAttributeName As String = Nothing, Optional ByVal sTitleAttributeValue As String = Nothing, Optional ByVal sComment As String = Nothing, Optional ByVal sComment2 As String = Nothing) As XmlNode
        Dim Node As XmlNode = XmlAddElement(XmlResultDoc, Result, "EQUIPMENT", "TYPE", sType, sTitle, sTitleAttributeName, sTitleAttributeValue, sComment, sComment2)

        Return Node
    End Function


End Module
