Imports Pickering.Piplx.Interop

Public Class MatrixTests

    <Fact>
    Public Sub LXI_Matrix_schaltet_Bits_und_Kreuzpunkte()
        Dim lxi As cls_matrix = cls_matrix.Create("lxi_matrix 127.0.0.1 1024")
        lxi.Connect()
        Dim info As String = Nothing
        lxi.Identifikation(info)
        Assert.False(String.IsNullOrEmpty(info))
        lxi.Set_Bit(3, True)
        lxi.Set_Corsspoint(2, 3, True)
        ' Bit 3 and crosspoint (2,3) together are expected to close bits 3 and 11. The sort keeps
        ' the check independent of the order of the closed bits.
        Assert.Equal({3, 11}, PiplxModule.Geschlossen.OrderBy(Function(b) b))
        lxi.Set_Bit(3, False)
        Assert.Equal({11}, PiplxModule.Geschlossen)
        Assert.True(lxi.isAktiv())
        ' Column 9 is out of range and must raise the bit error, not be ignored.
        Assert.Equal("Konnte LXI-Matrix_Bit nicht setzen", Assert.Throws(Of Exception)(Sub() lxi.Set_Corsspoint(9, 1, True)).Message)
        lxi.Reset()
        Assert.Empty(PiplxModule.Geschlossen)
        lxi.Disconnect()
        ' After Disconnect, Reset is expected to fail instead of doing nothing.
        Assert.Equal("Konnte LXI-Matrix nicht Reseten", Assert.Throws(Of Exception)(Sub() lxi.Reset()).Message)
    End Sub

    <Fact>
    Public Sub LXI_Matrix_Verbindungsfehler_erreicht_den_Aufrufer()
        Dim lxi As cls_matrix = cls_matrix.Create("LXI_Matrix keine-ip 1024")
        ' An unresolvable host makes Connect throw. The message carries the "Matrix Socket fehler:
        ' " prefix.
        Assert.Equal("Matrix Socket fehler: Konnte LXI-Matrix nicht verbinden", Assert.Throws(Of Exception)(Sub() lxi.Connect()).Message)
    End Sub

    <Fact>
    Public Sub SH_Sw_Matrix_rechnet_Bit_in_X_und_Y_um()
        Dim sh As cls_matrix = cls_matrix.Create("SH-SW_Matrix 127.0.0.2 0 4 4")
        sh.Connect()
        Dim info As String = Nothing
        sh.Identifikation(info)
        ' Identifikation is expected to report the IP the matrix was created with.
        Assert.Contains("127.0.0.2", info)
        sh.Reset()
        sh.Set_Bit(6, True)
        sh.Set_Corsspoint(3, 1, True)
        Assert.True(sh.isAktiv())
        sh.Disconnect()
        Assert.False(sh.isAktiv())
        sh.Connect()
        ' The closed points are kept per IP and survive Disconnect and Connect. Bit 6 is expected
        ' to appear as X=2, Y=2.
        Assert.Equal({Tuple.Create(2, 2), Tuple.Create(3, 1)}, Matrix.Geschlossen("127.0.0.2"))
        ' The expected pairs fit counting bits from 1 in rows of four. Bit 6 gives X=2, Y=2 and
        ' bit 40 gives X=4, Y=10.
        Assert.Equal("Konnte SH-Sw Matrix Bit nicht setzen: X=4 Y=10", Assert.Throws(Of Exception)(Sub() sh.Set_Bit(40, True)).Message)
        Assert.Equal("Konnte SH-Sw Matrix Bit nicht setzen: X=9 Y=1", Assert.Throws(Of Exception)(Sub() sh.Set_Corsspoint(9, 1, True)).Message)
        sh.Reset()
        Assert.Empty(Matrix.Geschlossen("127.0.0.2"))
        sh.Disconnect()
    End Sub

    <Fact>
    Public Sub Unbekannte_Matrix_wirft()
        Assert.Equal("Unbekannte IO - Relaiskarte", Assert.Throws(Of ArgumentException)(Function() cls_matrix.Create("Relaiskarte 127.0.0.1 1")).Message)
        ' Create accepts the unresolvable host. Only Connect fails.
        Assert.Equal("Konnte SH-Sw Matrix nicht verbinden", Assert.Throws(Of Exception)(Sub() cls_matrix.Create("SH-SW_Matrix keine-ip 0 4 4").Connect()).Message)
    End Sub

End Class
