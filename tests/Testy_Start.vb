Imports Xunit
Imports JK_OPT_iPKO2KB

Public Class Testy_Start

    <Fact>
    Public Sub Okno_otwiera_sie_z_firma_z_bazy_Optimy()
        Odtworz_Baze()
        Using okno As New Form1
            okno.Show()
            ' The company name comes from the rebuilt Optima database, which holds Firma Demo.
            Assert.Equal("Firma Demo", okno.ComboBox_Bazy_Wielofirmowosc.Text)
        End Using
    End Sub

End Class
