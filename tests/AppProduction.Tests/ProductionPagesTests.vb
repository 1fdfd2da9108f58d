Imports System.Windows.Forms
Imports R1234YFapp

' V15-V18 The enablements, market, serial number, brand and information pages, from their menus.
Public Class ProductionPagesTests

    Private Shared Function AppIni() As String
        Return IO.File.ReadAllText(Station.Host("NANDFlash/ac/R1234YFapp.ini"))
    End Function

    ' V15 Production › Enablements: the dye cell's row, OK, is off in the setup values at once and on again
    ' at the next OK. Service › Market target USA takes the oil and dye cells out; EMEA puts the oil cells back.
    <Fact>
    Public Sub V15_EnablementsAndMarket()
        Station.Run(Sub()
                        ProductionMenu()
                        Pick(4)
                        Station.WaitPage(PAG.I60)
                        TapRow(3)
                        Station.Press(Keys.Enter)
                        Assert.Contains("bNoLoadCellDye=1.00", Values())
                        Assert.False(gblnDyeEnabled)
                        Station.Press(Keys.Enter)
                        Assert.Contains("bNoLoadCellDye=0.00", Values())
                        Station.Press(Keys.Escape)
                        Station.WaitPage(PAG.MENUPRODUCTION)
                        ServiceMenu()
                        Pick(14)
                        Station.WaitPage(PAG.MARKET)
                        TapRow(0)
                        Station.Press(Keys.Enter)
                        Station.WaitPage(PAG.MENUSERVICE)
                        Assert.Equal(GMARKET.USA, gidMarket)
                        Assert.Contains("Market = USA", AppIni())
                        Assert.Contains("bNoLoadCellOilIn=1.00", Values())
                        Pick(14)
                        Station.WaitPage(PAG.MARKET)
                        TapRow(1)
                        Station.Press(Keys.Enter)
                        Station.WaitPage(PAG.MENUSERVICE)
                        Assert.Equal(GMARKET.EMEA, gidMarket)
                        Assert.Contains("bNoLoadCellOilIn=0.00", Values())
                        Station.Sensor("dye", "150")
                    End Sub)
    End Sub

    ' V16 Production › Serial number, typed on the keypad: stored in the EEPROM; the field takes no more than
    ' the 13 characters of a serial number.
    <Fact>
    Public Sub V16_SerialNumber()
        Station.Run(Sub()
                        ProductionMenu()
                        Pick(13)
                        Station.WaitPage(PAG.I70)
                        WaitText("Barcode")
                        Station.Press(Keys.Escape)
                        Dim field As Control = gCtl.Ctl(2).ctl
                        field.Text = ""
                        For Each c In "12121212121212" ' 14 keys
                            Dim a As New KeyEventArgs(CType(AscW(c), Keys))
                            GetType(Control).GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(field, {a})
                            GetType(Control).GetMethod("OnKeyUp", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(field, {a})
                            Station.Wait(Function() False, 0.1)
                        Next
                        Station.Wait(Function() False, 2)
                        Assert.Equal("1212121212121", field.Text.Trim())
                        Station.Press(Keys.Enter)
                        Station.WaitPage(PAG.MENUPRODUCTION)
                        Assert.Contains("serial_number=1212121212121", IO.File.ReadAllText(Station.Host("eeprom.txt")))
                        Assert.Equal("1212121212121", gstrSerialNumber)
                    End Sub)
    End Sub

    ' V17 Production › Brand: the brands are the layouts (*.lay) in the program's folder; one chosen sets the
    ' layout keys of R1234YFapp.ini from it; "default" clears them.
    <Fact>
    Public Sub V17_Brand()
        Station.Run(Sub()
                        IO.File.WriteAllText(Station.Host("NANDFlash/ac/Acme.lay"),
                            "[LAYOUT]" & vbCrLf & "Manufacturer = Acme Service" & vbCrLf & "Acname = Acme YF" & vbCrLf & "Background = 255,255,255" & vbCrLf)
                        ProductionMenu()
                        Pick(2)
                        Station.WaitPage(PAG.BRAND)
                        TapRow(1)
                        Station.Press(Keys.Enter)
                        Station.WaitPage(PAG.MENUPRODUCTION)
                        Assert.Contains("Brand = ACME", AppIni())
                        Assert.Contains("Manufacturer = Acme Service", AppIni())
                        Pick(2)
                        Station.WaitPage(PAG.BRAND)
                        TapRow(0)
                        Station.Press(Keys.Enter)
                        Station.WaitPage(PAG.MENUPRODUCTION)
                        Assert.Contains("Brand = " & vbCrLf, AppIni())
                        IO.File.Delete(Station.Host("NANDFlash/ac/Acme.lay"))
                    End Sub)
    End Sub

    ' V18 Functions › Versions, Legal and Video instructions: the serial number and program version listed,
    ' legal.txt shown; the videos refused while the card holds no video player, listed once it does.
    <Fact>
    Public Sub V18_InformationPages()
        Station.Run(Sub()
                        Menu(1, 1)
                        Station.WaitPage(PAG.VERSION)
                        Station.Wait(Function() False, 1)
                        Dim rows As New Text.StringBuilder
                        For i = 0 To 3
                            rows.Append(Row(GetType(uVersioni), i).des).Append("=").Append(Row(GetType(uVersioni), i).dat).Append("|")
                        Next
                        Assert.Contains(gstrSerialNumber, rows.ToString())
                        Menu(1, 2)
                        Station.WaitPage(PAG.LEGAL)
                        Station.Wait(Function() False, 1)
                        Dim legal As String = IO.File.ReadAllText(Station.Host("NANDFlash/ac/legal.txt"))
                        Assert.Contains(legal.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)(0), ControlTexts())
                        Station.Press(Keys.Escape)
                        Station.WaitPage(PAG.MENUFUNCTIONS)
                        Pick(4)
                        ' The refusal shows for 2 s while the key is taken (app_MsgBox): its text stays in the box.
                        Assert.Contains("player.exe", fMain.lblMsgBox.Text)
                        Try
                            IO.File.WriteAllText(Station.Host("SDMemory/player.exe"), "")
                            IO.Directory.CreateDirectory(Station.Host("SDMemory/multimedia"))
                            IO.File.WriteAllText(Station.Host("SDMemory/multimedia/V_0001_EN_Recovery.wmv"), "")
                            Pick(4)
                            Assert.True(Station.Wait(Function() fMain.Controls.OfType(Of clsLstMobile)().Any(Function(l) l.Visible)), Screen())
                            Dim videos = CType(GetType(uMenu).GetField("aulstVdata", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), UDT_LSTCOLITEM())
                            Assert.Equal("Recovery", videos(0).des)
                            Station.Press(Keys.Escape)
                        Finally
                            IO.File.Delete(Station.Host("SDMemory/player.exe"))
                            IO.Directory.Delete(Station.Host("SDMemory/multimedia"), True)
                        End Try
                    End Sub)
    End Sub
End Class
