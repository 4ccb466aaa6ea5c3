Imports System.Data
Imports EDKB05.Common
Imports Xunit

Public Class EDKB05CommonTests

    <Fact>
    Public Sub CryptoRoundTripsTextAboveCode127()
        Dim text As String = "Prüfung für Größe: 100 € ©"
        Dim encrypted As String = Crypto.EncryptText(text)
        ' Without this check the equality below would also pass if EncryptText returned its input
        ' unchanged.
        Assert.NotEqual(text, encrypted)
        Assert.Equal(text, Crypto.DecryptText(encrypted))
    End Sub

    <Fact>
    Public Sub GetDSNReadsTheFirstLineOfJournaleconn()
        Assert.Equal("Data Source=127.0.0.1;Initial Catalog=bms;User ID=bms;Password=bms", Datenbank.GetDSN())
    End Sub

    <Fact>
    Public Sub SettingsReadSettingsXml()
        Dim settings As New Settings()
        Assert.Equal("30", settings.GetValueByXPath("root/config/SqlTimeout", "seconds"))
        ' A path that matches no node yields an empty string rather than an exception.
        Assert.Equal("", settings.GetValueByXPath("root/config/Missing", "seconds"))
        Assert.Equal("SqlTimeout", settings.GetNodeByXPath("root/config/SqlTimeout").Name)
        Assert.Equal(30, settings.GetSqlTimeout())
    End Sub

    <Fact>
    Public Sub IsDataSetValidNeedsARowInTheFirstTable()
        Dim ds As New DataSet()
        ' With no table at all the data set is invalid, and a first table with a column but no
        ' rows is still invalid; one row in it is enough.
        Assert.False(Tools.IsDataSetValid(ds))
        ds.Tables.Add().Columns.Add("A")
        Assert.False(Tools.IsDataSetValid(ds))
        ds.Tables(0).Rows.Add("x")
        Assert.True(Tools.IsDataSetValid(ds))
    End Sub

End Class
