Imports DeviceLib

''' <summary>
''' Switches a matrix given as in cls_matrix.Create, e.g. "SH-SW_Matrix 127.0.0.1 0 4 4" (the
''' default) or "LXI_Matrix 127.0.0.1 1024".
''' </summary>
Module Program
    Function Main(ByVal args As String()) As Integer
        Dim matrix As cls_matrix = cls_matrix.Create(If(args.Length > 0, String.Join(" ", args), "SH-SW_Matrix 127.0.0.1 0 4 4"))
        matrix.Connect()
        Dim info As String = Nothing
        matrix.Identifikation(info)
        Console.WriteLine("Identifikation: " & info)
        matrix.Set_Bit(6, True)
        matrix.Set_Corsspoint(1, 2, True)
        Console.WriteLine("Bit 6 und Kreuzpunkt (1, 2) geschlossen, aktiv: " & matrix.isAktiv())
        matrix.Reset()
        matrix.Disconnect()
        Return 0
    End Function
End Module
