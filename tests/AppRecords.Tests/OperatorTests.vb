Imports System.Windows.Forms
Imports R1234YFapp

' D03 Operators (Operator.csv): the operator step's list starts with "new operator"; the new operator
' page refuses an empty name and appends the operator; the one chosen goes on the procedure's ticket.
Public Class OperatorTests
    <Fact>
    Public Sub OperatorsAreAddedAndOneIsChosen()
        Using u As New Unit()
            Pages.Boot(u)
            Dim csv As String = u.Host("NANDFlash/ac/Operator.csv")
            modApp.gPagReturn = modApp.PAG.MENUMAIN ' the procedure that asked
            Pages.Open(modApp.PAG.IUP, modApp.PAG.SELOPERATOR)
            Pages.Key(Keys.Enter) ' "+ new operator"
            Assert.Equal(modApp.PAG.NEWOPERATOR, modApp.gPag)
            Pages.Key(Keys.Enter)
            Assert.False(IO.File.Exists(csv)) ' no name: "value not valid"
            Add("Mario", "Rossi", "1")
            Pages.Key(Keys.Enter)
            Add("Anna", "Verdi", "2")
            Assert.Equal({"Mario;Rossi;1;", "Anna;Verdi;2;"}, IO.File.ReadAllLines(csv))

            Assert.Equal(modApp.PAG.SELOPERATOR, modApp.gPag)
            Pages.Tap("uSelOperator", "lstM", 1) ' the newest is listed first
            Pages.Key(Keys.Enter)
            Assert.Equal("Anna Verdi (2)", modApp.gstrOperatore)
            Assert.Equal(modApp.PAG.MENUMAIN, modApp.gPag)
        End Using
    End Sub

    Private Sub Add(ByVal name As String, ByVal surname As String, ByVal id As String)
        modAppLayout.gCtl.Ctl(1).ctl.Text = name
        modAppLayout.gCtl.Ctl(3).ctl.Text = surname
        modAppLayout.gCtl.Ctl(5).ctl.Text = id
        Pages.Key(Keys.Enter)
    End Sub
End Class
