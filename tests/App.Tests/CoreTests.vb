Imports Xunit
Imports App.SerialTransfer

Public Class CoreTests

    <Fact>
    Public Sub Crc16AndKermitCrcGiveTheirCheckValues()
        Dim check() As Byte = System.Text.Encoding.ASCII.GetBytes("123456789")
        Array.Copy(check, TapiCommNative._readBuffer, 9)
        TapiCommNative.CRC16(0, 9, False)
        Assert.Equal(&H31C3, TapiCommNative._crcValue)
        TapiCommNative.KCRC16(0, 9, False)
        Assert.Equal(&H2189, TapiCommNative._crcValue)
    End Sub

End Class
