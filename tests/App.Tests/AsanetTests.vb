' N03: an Asanet order run on the station. The order chosen on the Asanet page (uAsanet.AsanetRunningService,
' filled from a row of AsanetServices.txt) gets its result file \NANDFlash\AC\<order>_<pos>_<Y/N>_AsanetResult.xml
' when its procedure ends, and the order's STOP mark is removed, as the result page (wEsiti) does.
Imports System.IO
Imports R1234YFapp

Public Class AsanetTests

    <Fact>
    Public Sub OrderResultWrittenAndStopMarkRemoved()
        Using u As New Unit()
            app_IniSetup()
            ' The row AB123CD;Fiat;Panda;312;0000;000;12000;ZFA31200000123456;4711;2;New;Herr;Max;Muster;
            ' Hauptstr. 1;Berlin;10115;030123;01.02.2024 as the page keeps it.
            With uAsanet.AsanetRunningService
                .ordine = "4711/2"
                .targa = "AB123CD"
                .marca = "Fiat" & vbLf & "Panda"
                .km = "12000"
                .other_data = "Herr;Max;Muster;Hauptstr. 1;Berlin;10115;030123;ZFA31200000123456;312;0000;000"
                .ora_inizio_test = "01.02.2024 10:00"
                .ora_fine_test = "01.02.2024 10:30"
            End With
            gastrCliente(0) = "Max Muster" : gastrCliente(1) = "Fiat" : gastrCliente(2) = "Panda" : gastrCliente(3) = "AB123CD" : gastrCliente(4) = "12000"
            File.WriteAllText(u.Host("NANDFlash/ac/4711_2.STOP"), "")

            app_ASANETObject_WriteResultDataFile(PAG.RECUPERO)
            app_removeSTOPFile()

            Dim xml As String = File.ReadAllText(u.Host("NANDFlash/ac/4711_2_Y_AsanetResult.xml"))
            Assert.Contains("AB123CD", xml)
            Assert.Contains("ZFA31200000123456", xml)
            Assert.Contains("RECOVERY", xml)
            Assert.False(File.Exists(u.Host("NANDFlash/ac/4711_2.STOP")))
        End Using
    End Sub

End Class
