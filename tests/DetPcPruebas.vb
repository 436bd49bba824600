''' <summary>The numbering ranges of a workstation (DETPC); each test uses a workstation of its own.</summary>
<Collection("Servidor")>
Public Class DetPcPruebas

    ''' <summary>
    ''' xUnit builds a new test class instance for each test, so every test works through a
    ''' SentRangoComprobanteDetalle and connection of its own.
    ''' </summary>
    Dim rangos As New SentRangoComprobanteDetalle

    ''' <summary>
    ''' Assigns receipt type comprobante to the workstation with range 1 to 5000 and last number
    ''' 100, the values the tests later read back as RANGO1, RANGO2 and ULTIMO, and returns
    ''' Insertar's result.
    ''' </summary>
    Private Function Asignar(ByVal ip As String, ByVal comprobante As Long) As Boolean
        Return rangos.Insertar(1, 1, ip, comprobante, 1, 5000, 100, "EPSON", 7, "001-001", "12345678", "2027-12-31")
    End Function

    ''' <summary>
    ''' Single throws when the workstation has no row or several rows of that receipt type, so each
    ''' caller also checks that no duplicate was written.
    ''' </summary>
    Private Function Fila(ByVal ip As String, ByVal comprobante As Long) As DataRow
        Return rangos.CargarDetPc(1, ip, 1).Rows.Cast(Of DataRow).Single(Function(f) CLng(f("CODCOMPROBANTE")) = comprobante)
    End Function

    <Fact>
    Public Sub InsertarAsignaElRangoYLaMismaFilaDosVecesDaFalse()
        Assert.True(Asignar("127.0.0.11", 1))
        Assert.False(Asignar("127.0.0.11", 1))
        Dim f = Fila("127.0.0.11", 1)
        Assert.Equal({1L, 5000L, 100L}, {CLng(f("RANGO1")), CLng(f("RANGO2")), CLng(f("ULTIMO"))})
    End Sub

    <Fact>
    Public Sub ExisteDetPcSoloParaElComprobanteAsignado()
        Asignar("127.0.0.12", 1)
        Assert.True(rangos.ExisteDetPc("127.0.0.12", 1, 1, 1))
        Assert.False(rangos.ExisteDetPc("127.0.0.12", 1, 1, 2))
    End Sub

    <Fact>
    Public Sub ModificarCambiaRangoUltimoImpresoraPuntoTimbradoYValidez()
        Asignar("127.0.0.13", 1)
        Assert.True(rangos.Modificar(1, 1, "127.0.0.13", 1, 10, 20, 15, "HP", 7, "002-003", "87654321", "2028-01-15"))
        Dim f = Fila("127.0.0.13", 1)
        Assert.Equal({10L, 20L, 15L}, {CLng(f("RANGO1")), CLng(f("RANGO2")), CLng(f("ULTIMO"))})
        Assert.Equal({"HP", "002-003", "87654321", "15/01/2028"}, {f("IMPRESORA"), f("PUNTOEXPEDICION"), f("NROTIMBRADO"), f("FECHAVALIDEZ")})
    End Sub

    <Fact>
    Public Sub EliminarQuitaLaFila()
        Asignar("127.0.0.14", 1)
        Assert.True(rangos.Eliminar(1, 1, "127.0.0.14", 1))
        Assert.False(rangos.ExisteDetPc("127.0.0.14", 1, 1, 1))
    End Sub

    <Fact>
    Public Sub CargarDetPcListaLosComprobantesDeLaEstacionConSusNombres()
        Asignar("127.0.0.15", 1)
        Asignar("127.0.0.15", 2)
        Asignar("127.0.0.16", 1)
        Dim filas = rangos.CargarDetPc(1, "127.0.0.15", 1).Rows.Cast(Of DataRow).OrderBy(Function(f) CLng(f("CODCOMPROBANTE"))).ToList()
        Assert.True(Servidor.Cerrada(rangos))
        Assert.Equal({"FC", "FCR"}, filas.Select(Function(f) CStr(f("NUMTIPOCOMPRO"))))
        Assert.Equal({"Factura contado", "31/12/2027"}, {filas(0)("DESCOMPROBANTE"), filas(0)("FECHAVALIDEZ")})
    End Sub

    <Fact>
    Public Sub UltimoDaElUltimoNumeroYLaImpresora()
        Asignar("127.0.0.17", 1)
        Dim lector = rangos.Ultimo(1, "127.0.0.17", 1, 1)
        Assert.True(lector.Read())
        Assert.Equal(100L, CLng(lector("ULTIMO")))
        Assert.Equal("EPSON", lector("IMPRESORA"))
        lector.Close()
    End Sub

    <Fact>
    Public Sub ModificarUltimoFijaElUltimoNumero()
        Asignar("127.0.0.18", 1)
        Assert.True(rangos.ModificarUltimo(1, 1, "127.0.0.18", 1, 250))
        Dim lector = rangos.Ultimo(1, "127.0.0.18", 1, 1)
        lector.Read()
        Assert.Equal(250L, CLng(lector("ULTIMO")))
        lector.Close()
    End Sub

    <Fact>
    Public Sub ModificarDescuentoFijaElMaximoDescuento()
        Asignar("127.0.0.19", 1)
        Assert.True(rangos.ModificarDescuento(1, 1, "127.0.0.19", 1, "5", "12.5", 7))
        Assert.Equal(12.5D, rangos.MaximoDescuento(1, "127.0.0.19", 1, 1))
    End Sub

    <Fact>
    Public Sub MaximaComisionDaElTotalDeComision()
        Asignar("127.0.0.20", 1)
        Servidor.Sql("UPDATE DETPC SET TOTALCOMISION = @P0 WHERE IP = @P1", "3.5", "127.0.0.20")
        Assert.Equal(3.5D, rangos.MaximaComision(1, "127.0.0.20", 1, 1))
    End Sub

    <Fact>
    Public Sub MaximosFallanSinFila()
        Assert.ThrowsAny(Of Exception)(Sub() rangos.MaximoDescuento(1, "127.0.0.21", 1, 1))
        Assert.ThrowsAny(Of Exception)(Sub() rangos.MaximaComision(1, "127.0.0.21", 1, 1))
    End Sub

    <Fact>
    Public Sub ActivoSoloConUnaFilaActiva()
        Asignar("127.0.0.22", 1)
        Assert.Equal({True, True, True}, {rangos.ActivoDetPc("127.0.0.22", 1, 1, 1), rangos.ActivoDetPc_sincomprobante("127.0.0.22", 1, 1), rangos.ActivoPc("127.0.0.22", 1, 1)})
        Assert.Equal({False, False, False}, {rangos.ActivoDetPc("127.0.0.22", 1, 1, 2), rangos.ActivoDetPc_sincomprobante("127.0.0.23", 1, 1), rangos.ActivoPc("127.0.0.23", 1, 1)})
    End Sub

    <Fact>
    Public Sub ApagarUnComprobanteLoDesactivaYBorraSuDescuento()
        Asignar("127.0.0.24", 1)
        Asignar("127.0.0.24", 2)
        rangos.ModificarDescuento(1, 1, "127.0.0.24", 1, "5", "12.5", 7)
        Assert.True(rangos.ModificarActivoDetpc(1, 1, "127.0.0.24", 1, 7, 0))
        Assert.False(rangos.ActivoDetPc("127.0.0.24", 1, 1, 1))
        Assert.True(rangos.ExisteDetPc("127.0.0.24", 1, 1, 1))
        Assert.True(rangos.ActivoDetPc("127.0.0.24", 1, 1, 2))
        Assert.Equal(0D, rangos.MaximoDescuento(1, "127.0.0.24", 1, 1))
    End Sub

    <Fact>
    Public Sub ComprobanteCeroCambiaTodosLosComprobantes()
        Asignar("127.0.0.25", 1)
        Asignar("127.0.0.25", 2)
        Assert.True(rangos.ModificarActivoDetpc(1, 1, "127.0.0.25", 0, 7, 0))
        Assert.False(rangos.ActivoPc("127.0.0.25", 1, 1))
        Assert.True(rangos.ModificarActivoDetpc(1, 1, "127.0.0.25", 0, 7, 1))
        Assert.True(rangos.ActivoDetPc("127.0.0.25", 1, 1, 1) And rangos.ActivoDetPc("127.0.0.25", 1, 1, 2))
    End Sub
End Class
