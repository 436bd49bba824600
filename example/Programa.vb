' A host program's use of SentRangoComprobanteDetalle: it assigns two receipt types to a workstation,
' reads and moves on the last number, and lists what the workstation has.
Module Programa

    Sub Main()
        Dim rangos As New SentRangoComprobanteDetalle.SentRangoComprobanteDetalle
        Dim ip = "127.0.0.10"

        Console.WriteLine("Insertar FC:  " & rangos.Insertar(1, 1, ip, 1, 1, 5000, 0, "EPSON-1", 7, "001-001", "12345678", "2027-12-31"))
        Console.WriteLine("Insertar FCR: " & rangos.Insertar(1, 1, ip, 2, 1, 3000, 0, "EPSON-2", 7, "001-002", "12345679", "2027-06-30"))

        Dim lector = rangos.Ultimo(1, ip, 1, 1)
        If lector.Read() Then Console.WriteLine("Ultimo FC:    " & lector("ULTIMO") & " en " & lector("IMPRESORA"))
        lector.Close()
        Console.WriteLine("ModificarUltimo FC a 1: " & rangos.ModificarUltimo(1, 1, ip, 1, 1))

        For Each fila As DataRow In rangos.CargarDetPc(1, ip, 1).Rows
            Console.WriteLine(String.Format("{0} {1,-16} {2}-{3} ultimo {4}  {5}  timbrado {6} hasta {7}", fila("NUMTIPOCOMPRO"), fila("DESCOMPROBANTE"),
                fila("RANGO1"), fila("RANGO2"), fila("ULTIMO"), fila("PUNTOEXPEDICION"), fila("NROTIMBRADO"), fila("FECHAVALIDEZ")))
        Next
    End Sub
End Module
