' Builds a one-page PdfSharp AC report from the data the caller places in the public fields before
' calling GenerateReport. The nested classes only hold data: ReportHeader gives the title, output
' file and logo, AcUnit rows list unit details, Vehicle carries the car and owner details, and
' Measure rows fill the results table. GenerateReport draws from top to bottom. It moves a running
' y coordinate down after each line and separates the sections with horizontal rules, then saves
' the file. It returns False and sets errMessage when anything inside its Try fails, and True
' otherwise.
Imports System.Drawing.Imaging
Imports System.IO
Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf

Public Class CoWoReport

  ''' <summary>
  ''' Contact and tax details of a workshop; every field is a string with no default, so an unset
  ''' field is Nothing.
  ''' </summary>
  Public Class Garage
    Public company As String
    Public addition As String
    Public address As String
    Public postalCode As String
    Public city As String
    Public state As String
    Public phone As String
    Public phoneMobile As String
    Public fax As String
    Public email As String
    Public internetAdress As String
    Public taxNumber As String
    Public TaskId As String
  End Class 'Garage

  ''' <summary>
  ''' One description/value pair, printed as a row under the AC Unit and Version headings.
  ''' </summary>
  Public Class AcUnit
    Public Sub New(ByVal desc As String, ByVal val As String)

      description = desc
      value = val
    End Sub

    Public description As String
    Public value As String
  End Class 'AcUnit

  ''' <summary>
  ''' Vehicle and owner details for the vehicle section; km is an Integer and prints as 0 when never
  ''' set.
  ''' </summary>
  Public Class Vehicle
    Public id As String
    Public make As String
    Public model As String
    Public vin As String
    Public plate As String
    Public km As Integer
    Public name As String
    Public surname As String
    Public phone As String
    Public town As String
    Public zipcode As String
    Public email As String

    Public operator_ As String
  End Class 'Vehicle

  ''' <summary>
  ''' One row of the results table; a Nothing field leaves its cell blank.
  ''' </summary>
  Public Class Measure
    Public description As String
    Public unit As String
    Public measure As String
    Public result As String
  End Class 'Measure

  ''' <summary>
  ''' Optional settings: a Nothing title becomes "AC Report", a Nothing filename becomes
  ''' "testreport.pdf", and a Nothing logo path draws no image.
  ''' </summary>
  Public Class ReportHeader
    Public reportTitle As String
    Public reportFilename As String
    Public logoFilename As String
  End Class

  ''' <summary>
  ''' Set only when GenerateReport fails; a later successful call leaves the previous message in
  ''' place.
  ''' </summary>
  Public errMessage As String
  Public unitData As List(Of AcUnit)
  Public vehicleData As Vehicle
  Public measuresData As List(Of Measure)
  Public header As ReportHeader

  ''' <summary>
  ''' header must be set before the call, because it is read before the Try block. measuresData must
  ''' also be set, since the results loop has no Nothing check; a failure there is caught and
  ''' reported through errMessage.
  ''' </summary>
  Public Function GenerateReport() As Boolean
    Dim reportTitle As String = "AC Report"
    If header.reportTitle IsNot Nothing Then reportTitle = header.reportTitle


    Dim pdfdoc As PdfDocument = Nothing

    Dim strData As String, strOra As String

    Try
      'create new pdf.document object 
      pdfdoc = New PdfDocument()
      'fill documents information 
      Dim info As PdfDocumentInformation = pdfdoc.Info
      info.Author = "Ixdalin"
      info.Creator = "Ixdalin"
      info.Subject = "AC report for CoWo"
      info.Title = reportTitle

      ' Fonts for 10-point body text, the 24-point page title, 10-point bold headings and 8-point
      ' list rows.
      Dim f As XFont = New XFont("Helvetica", 10, XFontStyle.Regular)
      Dim fBigTitle As XFont = New XFont("Helvetica", 24, XFontStyle.Regular)
      Dim fTitle As XFont = New XFont("Helvetica", 10, XFontStyle.Bold)
      Dim fMinus As XFont = New XFont("Helvetica", 8, XFontStyle.Regular)

      'add page to the pdf.document 
      Dim pdfpage As PdfPage = pdfdoc.AddPage()
      'using the page add you get XGraphics and can draw into this page 
      Dim xgraph As XGraphics = XGraphics.FromPdfPage(pdfpage)

      ' Right edge for the rules and the title box, 15 points in from the page edge; a page 595
      ' points wide gives 580, which matches the 15-point left margin.
      Dim pageWidth As Double = pdfpage.Width.Value - 15

      ' The large title is centred across the full page width, in a 16-point band that starts 25
      ' points from the top.
      xgraph.DrawString(reportTitle, fBigTitle, XBrushes.Black, New XRect(0, 25, pdfpage.Width, 16), XStringFormats.Center)

      'Linea titolo
      Dim pen As XPen = New XPen(XColors.Black, 0.4)
      ' The title box runs from x 15 to pageWidth, the same span as the rules, with its top at 85
      ' and its bottom at 101.
      Dim rectTitle As XRect = New XRect(15, 85, pageWidth - 15, 16)

      ' The logo is drawn at its natural size with its top-left corner at (105, 85). The title is
      ' drawn into the same box afterwards, so it lies over the image.
      If header.logoFilename IsNot Nothing Then
        Dim ext As String = Path.GetExtension(header.logoFilename).ToLower
        Try
          Using image As XImage = XImage.FromFile(header.logoFilename)
            If image IsNot Nothing Then
              xgraph.DrawImage(image, rectTitle.Left + 90, rectTitle.Top)
            End If
          End Using
        Catch exc As Exception
          ' A logo that cannot be loaded does not stop the report; the exception text is printed
          ' in red at (15, 97) instead.
          xgraph.DrawString(exc.Message, f, XBrushes.Red, 15, 97)
        End Try
      End If
      xgraph.DrawString(reportTitle, fTitle, XBrushes.Black, rectTitle, XStringFormats.TopCenter)

      ' y is an Int32, so every later step moves in whole points; here 101 + 15 gives 116.
      Dim y As Int32 = rectTitle.Bottom + 15
      xgraph.DrawLine(pen, 15, y, pageWidth, y)

      ' --- Garage Info
      Dim ts As String = ""

      ' Garage lines fall at y 131, 147 and 163. Each piece is appended only when it is not
      ' Nothing.
      y += 15
      ts = ""
      If ggarageData.company IsNot Nothing Then
        ts += ggarageData.company
      End If
      If ggarageData.address IsNot Nothing Then
        ts += " - " + ggarageData.address
      End If
      xgraph.DrawString(ts, f, XBrushes.Black, 265, y)

      y += 16
      ts = ""
      If ggarageData.postalCode IsNot Nothing Then
        ts += ggarageData.postalCode
      End If
      If ggarageData.city IsNot Nothing Then
        ts += " - " + ggarageData.city
      End If
      If ggarageData.state IsNot Nothing Then
        ts += " - " + ggarageData.state
      End If
      xgraph.DrawString(ts, f, XBrushes.Black, 265, y)

      y += 16
      ts = ""
      If ggarageData.phone IsNot Nothing Then
        ts += "Tel: " + ggarageData.phone
      End If
      If ggarageData.phoneMobile IsNot Nothing Then
        ts += " - Mobile: " + ggarageData.phoneMobile
      End If
      If ggarageData.fax IsNot Nothing Then
        ts += " - Fax: " + ggarageData.fax
      End If
      xgraph.DrawString(ts, f, XBrushes.Black, 265, y)

      ' Email is the only garage line that adds height conditionally, so the date lands at 195
      ' with an email and at 179 without one.
      y += 16
      If ggarageData.email IsNot Nothing Then
        xgraph.DrawString(ggarageData.email, f, XBrushes.Black, 265, y)
        y += 16
      End If

      'Linea Time
      '--- Current Date/Time
      strData = String.Format("{0:00}/{1:00}/{2:00}", Now.Day, Now.Month, Now.Year)
      strOra = String.Format("{0:00}:{1:00}", Now.Hour, Now.Minute)

      ' When gidMetrica is GMETRICA.EN and gidMarket is GMARKET.USA, the date order becomes
      ' month/day/year and the time uses the current culture's short pattern instead of 24-hour
      ' hh:mm.
      If gidMetrica = GMETRICA.EN And gidMarket = GMARKET.USA Then
        strData = String.Format("{0:00}/{1:00}/{2:00}", Now.Month, Now.Day, Now.Year)
        strOra = Now.ToShortTimeString
      End If

      ' Labels at x 155 with values at x 265 line up with the garage lines above.
      xgraph.DrawString(lng_Gets(modLingue.IDS.Data).ToUpper, f, XBrushes.Black, 155, y)
      xgraph.DrawString(strData, f, XBrushes.Black, 265, y)
      y += 16
      xgraph.DrawString(lng_Gets(modLingue.IDS.Ora).ToUpper, f, XBrushes.Black, 155, y)
      xgraph.DrawString(strOra, f, XBrushes.Black, 265, y)
      y += 16

      xgraph.DrawString(lng_Gets(modLingue.IDS.Operator_), f, XBrushes.Black, 155, y)
      ' The operator name is read from vehicleData; its label is printed even when the name is
      ' Nothing.
      If vehicleData.operator_ IsNot Nothing Then
        xgraph.DrawString(vehicleData.operator_, f, XBrushes.Black, 265, y)
      End If

      y += 15
      xgraph.DrawLine(pen, 15, y, pageWidth, y)

      y += 15
      xgraph.DrawString("AC Unit", fTitle, XBrushes.Black, 155, y)
      xgraph.DrawString("Version", fTitle, XBrushes.Black, 345, y)

      y += 16
      ' A Nothing unitData prints only the headings; each unit adds a 16-point row.
      If unitData IsNot Nothing Then
        For Each unitInfo As AcUnit In unitData
          xgraph.DrawString(unitInfo.description, fMinus, XBrushes.Black, 155, y)
          xgraph.DrawString(unitInfo.value, fMinus, XBrushes.Black, 345, y)

          y += 16
        Next
      End If
      ' The rule is drawn at the current y without a further step, so it sits right under the last
      ' unit row.
      xgraph.DrawLine(pen, 15, y, pageWidth, y)

      y += 15
      ' --- VEHICLE
      If vehicleData IsNot Nothing Then
        ' Labels are at x 155 and values at x 345. Each row advances 16 even when its value is
        ' Nothing, except the final Email row, which relies on the 15-point step that follows.
        With vehicleData
          ts = ""

          xgraph.DrawString(lng_Gets(modLingue.IDS.Dati_veicolo), f, XBrushes.Black, 155, y)
          If .make IsNot Nothing Then
            ts += .make
          End If
          If .model IsNot Nothing Then
            ts += " - " + .model
          End If
          xgraph.DrawString(ts, f, XBrushes.Black, 345, y)
          y += 16

          xgraph.DrawString("VIN ", f, XBrushes.Black, 155, y)
          If .vin IsNot Nothing Then
            xgraph.DrawString(vehicleData.vin, f, XBrushes.Black, 345, y)
          End If
          y += 16

          xgraph.DrawString(lng_Gets(modLingue.IDS.Targa), f, XBrushes.Black, 155, y)
          If .plate IsNot Nothing Then
            xgraph.DrawString(.plate, f, XBrushes.Black, 345, y)
          End If
          y += 16

          xgraph.DrawString(lng_Gets(modLingue.IDS.Km), f, XBrushes.Black, 155, y)
          xgraph.DrawString(vehicleData.km, f, XBrushes.Black, 345, y)
          y += 16

          xgraph.DrawString(lng_Gets(modLingue.IDS.Name), f, XBrushes.Black, 155, y)
          If .name IsNot Nothing Then
            xgraph.DrawString(.name, f, XBrushes.Black, 345, y)
          End If
          y += 16

          xgraph.DrawString(lng_Gets(modLingue.IDS.Surname), f, XBrushes.Black, 155, y)
          If .surname IsNot Nothing Then
            xgraph.DrawString(.surname, f, XBrushes.Black, 345, y)
          End If
          y += 16

          xgraph.DrawString(lng_Gets(modLingue.IDS.Tel), f, XBrushes.Black, 155, y)
          If .phone IsNot Nothing Then
            xgraph.DrawString(.phone, f, XBrushes.Black, 345, y)
          End If
          y += 16

          xgraph.DrawString(lng_Gets(modLingue.IDS.Citta), f, XBrushes.Black, 155, y)
          If .town IsNot Nothing Then
            xgraph.DrawString(vehicleData.town, f, XBrushes.Black, 345, y)
          End If
          y += 16

          xgraph.DrawString(lng_Gets(modLingue.IDS.ZipCode), f, XBrushes.Black, 155, y)
          If .zipcode IsNot Nothing Then
            xgraph.DrawString(.zipcode, f, XBrushes.Black, 345, y)
          End If
          y += 16

          xgraph.DrawString("Email", f, XBrushes.Black, 155, y)
          If .email IsNot Nothing Then
            xgraph.DrawString(.email, f, XBrushes.Black, 345, y)
          End If
        End With
      End If


      ' When vehicleData is Nothing the block is skipped, so this rule falls 30 points below the
      ' unit rule.
      y += 15
      xgraph.DrawLine(pen, 15, y, pageWidth, y)

      ' Results table headings sit at x 55, 185, 335 and 395, and the rows below use the same
      ' columns.
      y += 15
      xgraph.DrawString(lng_Gets(modLingue.IDS.Measurement_Result), fTitle, XBrushes.Black, 55, y)
      xgraph.DrawString(lng_Gets(modLingue.IDS.Unit_of_measurement), fTitle, XBrushes.Black, 185, y)
      xgraph.DrawString(lng_Gets(modLingue.IDS.Measure), fTitle, XBrushes.Black, 335, y)
      xgraph.DrawString(lng_Gets(modLingue.IDS.Test_result_is), fTitle, XBrushes.Black, 395, y)

      ' Adding 7.5 to the Int32 y rounds to an even whole number, so 307.5 becomes 308 and 308.5
      ' also becomes 308.
      y += 7.5
      xgraph.DrawLine(pen, 15, y, pageWidth, y)

      y += 15
      ' Only one page exists, so rows whose y has reached the page height are skipped rather than
      ' moved to a new page.
      For Each data As Measure In measuresData
        If y < pdfpage.Height.Value Then
          If data.description IsNot Nothing Then
            xgraph.DrawString(data.description, fMinus, XBrushes.Black, 55, y)
          End If
          If data.unit IsNot Nothing Then
            xgraph.DrawString(data.unit, fMinus, XBrushes.Black, 185, y)
          End If
          If data.measure IsNot Nothing Then
            xgraph.DrawString(data.measure, fMinus, XBrushes.Black, 335, y)
          End If
          If data.result IsNot Nothing Then
            xgraph.DrawString(data.result, fMinus, XBrushes.Black, 395, y)
          End If
          y += 16
        End If
      Next data

      ' Without a filename the default relative name is used and stored back into header, so the
      ' caller can find the written file.
      Dim fnm$ = "testreport.pdf"
      If header.reportFilename IsNot Nothing Then
        fnm = header.reportFilename
      Else
        header.reportFilename = fnm  'in uscita 
      End If
      pdfdoc.Save(fnm)
    Catch exc As Exception
      ' Failure is reported through errMessage and the False result instead of an exception.
      errMessage = exc.Message
      Return False
    Finally
      ' Runs after both the save and the Return False in Catch, so the document is released either
      ' way.
      pdfdoc.Dispose()
    End Try

    Return True
  End Function
End Class 'CoWoReport
