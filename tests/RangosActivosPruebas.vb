''' <summary>The company's active ranges (RANGOSACTIVOS) and their audit rows; each test uses ranges of its own.</summary>
<Collection("Servidor")>
Public Class RangosActivosPruebas

    ''' <summary>
    ''' A fresh instance for each test, as xUnit builds the class again per test.
    ''' </summary>
    Dim rangos As New SentRangoComprobanteDetalle

    ' Adds a range of receipt type 1 numbered from rango1 and gives its CODRANGO.
    Private Function Agregar(ByVal rango1 As Long) As Long
        ' Adds a type 1 range of 100 numbers, for example 1001 to 1100, valid from 2027-01-01 to
        ' 2027-12-31, and finds its code by RANGO1; each test uses a start of its own, so the
        ' lookup finds a single range.
        Assert.True(rangos.InsertarRANGOSACTIVOS(1, 1, 1, rango1, rango1 + 99, 0, "EPSON", 7, "001-001", "12345678", "2027-12-31", 1, "Factura contado", "2027-01-01"))
        Return CLng(Servidor.Sql("SELECT CODRANGO FROM RANGOSACTIVOS WHERE RANGO1 = @P0", rango1).Rows(0)(0))
    End Function

    <Fact>
    Public Sub InsertarDaElCodigoSiguienteAlMayorYAudita()
        ' MAX over an empty table gives null, so the first code is expected to be 1; otherwise it
        ' is max + 1. If the largest code is 3, the two ranges must get 4 and 5. Tests sharing the
        ' Servidor collection do not run in parallel, so no other insert comes between them.
        Dim mayor = Servidor.Sql("SELECT MAX(CODRANGO) FROM RANGOSACTIVOS").Rows(0)(0)
        Dim codigo = Agregar(1001)
        Assert.Equal(If(IsDBNull(mayor), 0L, CLng(mayor)) + 1, codigo)
        Assert.Equal(codigo + 1, Agregar(1101))
        Servidor.Auditada("RANGOSACTIVOS", "Rango1=1001 ", "NUMTIPOCOMPROBANTE=FC", 1, 0, 0)
    End Sub

    <Fact>
    Public Sub ModificarCambiaElRangoYAudita()
        Dim codigo = Agregar(2001)
        ' Moving the range to receipt type 2 must change its audit key to FCR and its listed type
        ' to FCR; the 0 before the code is expected to show as ACTIVO NO.
        Assert.True(rangos.ModificarRANGOSACTIVOS(1, 1, 2, 2101, 2200, 2150, "HP", 7, "002-003", "87654321", "2028-01-15", 0, codigo, "Factura credito", "2027-02-01"))
        Dim f = rangos.CargarDetPcRANGOSACTIVOS_BUSCAR(1, codigo).Rows(0)
        Assert.Equal({2L, 2101L, 2200L, 2150L}, {CLng(f("CODCOMPROBANTE")), CLng(f("RANGO1")), CLng(f("RANGO2")), CLng(f("ULTIMO"))})
        Assert.Equal({"FCR", "HP", "002-003", "87654321", "15/01/2028", "01/02/2027", "NO"}, {f("NUMTIPOCOMPRO"), f("IMPRESORA"), f("PUNTOEXPEDICION"), f("NROTIMBRADO"), f("FECHAVALIDEZ"), f("FECHAINICIOVALIDEZ"), f("ACTIVO")})
        Servidor.Auditada("RANGOSACTIVOS", "Rango1=2101 ", "NUMTIPOCOMPROBANTE=FCR", 0, 1, 0)
    End Sub

    <Fact>
    Public Sub EliminarQuitaElRangoYAudita()
        Dim codigo = Agregar(3001)
        Assert.True(rangos.EliminarRANGOSACTIVOS(1, 1, 1, codigo, "Factura contado", 7, 3001, 3100, "2027-12-31", "2027-01-01"))
        ' After deletion, searching by the code must give no rows.
        Assert.Equal(0, rangos.CargarDetPcRANGOSACTIVOS_BUSCAR(1, codigo).Rows.Count)
        Servidor.Auditada("RANGOSACTIVOS", "Rango1=3001 ", "NUMTIPOCOMPROBANTE=FC", 0, 0, 1)
    End Sub

    <Fact>
    Public Sub CargarListaLosRangosDeLaEmpresaYBuscarEncuentraUno()
        Dim codigo = Agregar(4001)
        ' Other tests add ranges for company 1 too, so the row is picked by its code.
        Dim f = rangos.CargarDetPcRANGOSACTIVOS(1, 1).Rows.Cast(Of DataRow).Single(Function(r) CLng(r("CODRANGO")) = codigo)
        Assert.True(Servidor.Cerrada(rangos))
        ' The branch fields come from the SUCURSAL row Servidor seeds, and dates are expected as
        ' dd/mm/yyyy.
        Assert.Equal({"FC", "Casa central", "001", "31/12/2027", "01/01/2027", "SI"}, {f("NUMTIPOCOMPRO"), f("DESCSUCURSAL"), f("NUMSUCURSAL"), f("FECHAVALIDEZ"), f("FECHAINICIOVALIDEZ"), f("ACTIVO")})
        Assert.Equal(4001L, CLng(rangos.CargarDetPcRANGOSACTIVOS_BUSCAR(1, codigo).Rows(0)("RANGO1")))
        Assert.True(Servidor.Cerrada(rangos))
        ' Company 2 has no ranges, so both the listing and the search by code must come back
        ' empty.
        Assert.Equal(0, rangos.CargarDetPcRANGOSACTIVOS(2, 1).Rows.Count)
        Assert.Equal(0, rangos.CargarDetPcRANGOSACTIVOS_BUSCAR(2, codigo).Rows.Count)
    End Sub
End Class
