' Service records of the unit (StoreDataModule): what each finished procedure measured, kept per
' vehicle (VIN) in plain text files on the unit, the warranty code printed with them, and the
' network helpers of the menu (ping test, file download).
Imports System.IO
Imports System.Globalization
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Reflection
Imports System.Text

Namespace Global.StoreDataModule

    Public Enum ServiceType
        ServiceRecovery
        ServiceCharge
        ServiceAuto
        ServiceScopingAuto
    End Enum

    ''' <summary>
    ''' Readings taken just before a recovery starts.
    ''' </summary>
    Public Class PreRecoverData
        Public Property HighSidePressure As Single
        Public Property LowSidePressure As Single
        Public Property Temperature As Single
        Public Property Humidity As Single
    End Class

    ''' <summary>
    ''' One vehicle's service record.
    ''' </summary>
    Public Class ReportData
        Public Property Vin As String = ""
        Public Property VehicleMake As String = ""
        Public Property VehicleModel As String = ""
        Public Property ServiceDateAndTime As DateTime
        Public Property WarrantyCode As String = ""
        Public Property AutoVinUsed As Boolean
        Public Property ChryslerMode As Boolean
        Public Property TalvedexMode As Boolean
        Public Property HighVoltageSystem As Boolean

        Public Property AmbientTemperature As Single
        Public Property AmbientHumidity As Single
        Public Property HighSidePressure As Single
        Public Property LowSidePressure As Single
        Public Property VacuumTime As TimeSpan

        Public Property RefrigerantRecovered As Single
        Public Property RefrigerantCharged As Single
        Public Property AmountRequired As Single
        Public Property OilRecovered As Single
        Public Property ChargedOil As Single
        Public Property UVDye As Single

        Public Property PercentageOfR1234yf As Single
        Public Property PercentageOfR134a As Single
        Public Property PercentageOfR22 As Single
        Public Property PercentageOfHCR152a As Single
        Public Property PercentageOfOtherGas As Single
        Public Property AirInRefrigerant As Single
    End Class

    ''' <summary>
    ''' Switches set at start-up and in the enablement pages, and the one store of records.
    ''' </summary>
    Public Class DataStoreAccess
        Private Shared m_store As DataStoreManager

        Public Shared Property DataStoreEnabled As Boolean
        Public Shared Property WarrantyCodeEnabled As Boolean

        Public Shared ReadOnly Property DataStore As DataStoreManager
            Get
                If m_store Is Nothing Then m_store = New DataStoreManager()
                Return m_store
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Keeps one record per VIN as "\NANDFlash\ac\StoreData\&lt;VIN&gt;.txt", one "Name=Value" line
    ''' per ReportData property (invariant culture). A recovery or an automatic service starts the
    ''' vehicle's record anew; a vacuum/flushing (ServiceScopingAuto) or a charge adds its own values
    ''' to it, so the record of a recovery-vacuum-charge sequence holds all three. The last recovery
    ''' is also kept under RecoverFileName.
    ''' </summary>
    Public Class DataStoreManager
        Public Const RecoverFileName As String = "_LastRecover"
        Private Const STORE_PATH As String = "\NANDFlash\ac\StoreData\"
        Private Const EXT As String = ".txt"

        Public Sub SaveData(ByVal vin As String, ByVal service As ServiceType, ByVal data As ReportData)
            If data Is Nothing Then Exit Sub
            If service = ServiceType.ServiceRecovery Then WriteRecord(RecoverFileName, data)
            If vin Is Nothing OrElse vin.Trim = "" Then Exit Sub

            Dim rec As ReportData
            Select Case service
                Case ServiceType.ServiceRecovery, ServiceType.ServiceAuto
                    rec = data
                Case Else
                    rec = LoadData(vin)
                    rec.Vin = data.Vin
                    rec.VehicleMake = data.VehicleMake
                    rec.VehicleModel = data.VehicleModel
                    rec.ServiceDateAndTime = data.ServiceDateAndTime
                    rec.AutoVinUsed = data.AutoVinUsed
                    rec.ChryslerMode = data.ChryslerMode
                    rec.AmbientTemperature = data.AmbientTemperature
                    rec.AmbientHumidity = data.AmbientHumidity
                    If service = ServiceType.ServiceScopingAuto Then
                        rec.VacuumTime = data.VacuumTime
                    Else
                        rec.HighVoltageSystem = data.HighVoltageSystem
                        rec.RefrigerantCharged = data.RefrigerantCharged
                        rec.ChargedOil = data.ChargedOil
                        rec.UVDye = data.UVDye
                        rec.HighSidePressure = data.HighSidePressure
                        rec.LowSidePressure = data.LowSidePressure
                        rec.AmountRequired = data.AmountRequired
                    End If
            End Select
            WriteRecord(vin, rec)
        End Sub

        ''' <summary>
        ''' The record kept under a VIN (or RecoverFileName); an empty record when there is none.
        ''' </summary>
        Public Function LoadData(ByVal vin As String) As ReportData
            Dim rec As New ReportData
            Dim nf As String = RecordFile(vin)
            If Not File.Exists(nf) Then Return rec

            For Each line As String In File.ReadAllLines(nf, Encoding.UTF8)
                Dim p As Integer = line.IndexOf("="c)
                If p < 1 Then Continue For
                Dim pi As PropertyInfo = GetType(ReportData).GetProperty(line.Substring(0, p))
                If pi Is Nothing Then Continue For
                Dim v As String = line.Substring(p + 1)
                Try
                    Select Case pi.PropertyType
                        Case GetType(String) : pi.SetValue(rec, v, Nothing)
                        Case GetType(Single) : pi.SetValue(rec, Single.Parse(v, CultureInfo.InvariantCulture), Nothing)
                        Case GetType(Boolean) : pi.SetValue(rec, Boolean.Parse(v), Nothing)
                        Case GetType(DateTime) : pi.SetValue(rec, DateTime.ParseExact(v, "s", CultureInfo.InvariantCulture), Nothing)
                        Case GetType(TimeSpan) : pi.SetValue(rec, TimeSpan.Parse(v, CultureInfo.InvariantCulture), Nothing)
                    End Select
                Catch ex As FormatException
                End Try
            Next
            Return rec
        End Function

        Public Sub DeleteData(ByVal vin As String)
            Dim nf As String = RecordFile(vin)
            If File.Exists(nf) Then File.Delete(nf)
        End Sub

        ''' <summary>
        ''' The VINs that have a record, in alphabetical order.
        ''' </summary>
        Public Function GetVinEntries() As List(Of String)
            Dim vins As New List(Of String)
            If Directory.Exists(STORE_PATH) Then
                For Each nf As String In Directory.GetFiles(STORE_PATH, "*" & EXT)
                    Dim vin As String = Path.GetFileNameWithoutExtension(nf)
                    If vin <> RecoverFileName Then
                        Dim v As String = LoadData(vin).Vin
                        vins.Add(If(v = "", vin, v))
                    End If
                Next
            End If
            vins.Sort(StringComparer.Ordinal)
            Return vins
        End Function

        ''' <summary>
        ''' Deletes every VIN's record.
        ''' </summary>
        Public Sub ClearVinEntries()
            For Each vin As String In GetVinEntries()
                DeleteData(vin)
            Next
        End Sub

        Private Sub WriteRecord(ByVal vin As String, ByVal data As ReportData)
            Dim sb As New StringBuilder
            For Each pi As PropertyInfo In GetType(ReportData).GetProperties()
                Dim v As Object = pi.GetValue(data, Nothing)
                Dim s As String
                If TypeOf v Is DateTime Then
                    s = CDate(v).ToString("s", CultureInfo.InvariantCulture)
                ElseIf TypeOf v Is IFormattable Then
                    s = CType(v, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
                Else
                    s = If(v Is Nothing, "", v.ToString())
                End If
                sb.Append(pi.Name).Append("="c).Append(s.Replace(vbCr, " ").Replace(vbLf, " ")).Append(vbCrLf)
            Next
            If Not Directory.Exists(STORE_PATH) Then Directory.CreateDirectory(STORE_PATH)
            File.WriteAllText(RecordFile(vin), sb.ToString(), Encoding.UTF8)
        End Sub

        ''' <summary>
        ''' A VIN's file; characters a file name cannot hold become "_".
        ''' </summary>
        Private Function RecordFile(ByVal vin As String) As String
            Dim nm As New StringBuilder
            For Each c As Char In If(vin, "").Trim()
                nm.Append(If(Array.IndexOf(Path.GetInvalidFileNameChars(), c) >= 0 OrElse c = "\"c OrElse c = "/"c, "_"c, c))
            Next
            Return STORE_PATH & nm.ToString() & EXT
        End Function
    End Class

    ''' <summary>
    ''' Warranty code of a service record: 12 characters "XXXX-XXXX-XX". The record's VIN (upper
    ''' case), service date and time (yyyyMMddHHmm), refrigerant recovered and charged and oil charged
    ''' (grams), vacuum time (whole minutes) and brand mode (C Chrysler, T Talvedex, S standard) are
    ''' joined with ";" into one text. The first eight characters are the CRC-32 (IEEE) of its UTF-8
    ''' bytes in hexadecimal, the last two the sum of those bytes modulo 256 in hexadecimal. The
    ''' same record always gives the same code.
    ''' </summary>
    Public Class WarrantyCode
        Public Function GenerateWarrantyCode(ByVal data As ReportData) As String
            If data Is Nothing Then Return ""
            Dim mode As String = If(data.ChryslerMode, "C", If(data.TalvedexMode, "T", "S"))
            Dim txt As String = String.Join(";", New String() {
                If(data.Vin, "").Trim().ToUpperInvariant(),
                data.ServiceDateAndTime.ToString("yyyyMMddHHmm", CultureInfo.InvariantCulture),
                Grams(data.RefrigerantRecovered), Grams(data.RefrigerantCharged), Grams(data.ChargedOil),
                CInt(Math.Floor(data.VacuumTime.TotalMinutes)).ToString(CultureInfo.InvariantCulture),
                mode})
            Dim b As Byte() = Encoding.UTF8.GetBytes(txt)

            Dim crc As UInteger = &HFFFFFFFFUI
            Dim sum As Integer = 0
            For Each x As Byte In b
                sum = (sum + x) And &HFF
                crc = crc Xor x
                For k As Integer = 1 To 8
                    If (crc And 1UI) <> 0 Then crc = (crc >> 1) Xor &HEDB88320UI Else crc = crc >> 1
                Next
            Next
            crc = crc Xor &HFFFFFFFFUI

            Dim h As String = crc.ToString("X8")
            Return h.Substring(0, 4) & "-" & h.Substring(4, 4) & "-" & sum.ToString("X2")
        End Function

        Private Shared Function Grams(ByVal kg As Single) As String
            Return CInt(Math.Round(kg * 1000)).ToString(CultureInfo.InvariantCulture)
        End Function
    End Class

    Public Class FileDownloader
        ''' <summary>
        ''' Sends four pings (1 s each) to the host and returns how many were answered.
        ''' </summary>
        Public Shared Function IsHostAccessible(ByVal ip As String) As Integer
            Dim n As Integer = 0
            Try
                Using p As New Ping()
                    For i As Integer = 1 To 4
                        Try
                            If p.Send(ip.Trim(), 1000).Status = IPStatus.Success Then n += 1
                        Catch ex As PingException
                        End Try
                    Next
                End Using
            Catch ex As Exception
            End Try
            Return n
        End Function

        ''' <summary>
        ''' Downloads url into file; False when the download fails.
        ''' </summary>
        Public Shared Function EasyDownloadFile(ByVal url As String, ByVal file As String) As Boolean
            Try
                Using wc As New WebClient()
                    wc.DownloadFile(url, file)
                End Using
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function
    End Class

End Namespace
