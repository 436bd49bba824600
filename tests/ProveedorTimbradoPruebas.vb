''' <summary>The suppliers' stamps (PROVEEDORTIMBRADO) and their audit rows; each test uses a stamp number of its own.</summary>
<Collection("Servidor")>
Public Class ProveedorTimbradoPruebas

    ''' <summary>
    ''' A fresh instance for each test, as xUnit builds the class again per test.
    ''' </summary>
    Dim rangos As New SentRangoComprobanteDetalle

    Private Sub Agregar(ByVal proveedor As Long, ByVal timbrado As String)
        ' Adds stamp timbrado for the supplier with numbers 1 to 500, valid to 2027-12-31, and
        ' with 1 as its last argument, which the listing shows as SI.
        Assert.True(rangos.InsertarPROVEEDORTIMBRADO(1, proveedor, timbrado, 1, 500, 7, "001-001", "2027-12-31", 1))
    End Sub

    Private Function Buscar(ByVal proveedor As Long, ByVal timbrado As String) As DataRow()
        ' Filters the search result by stamp number; each test's stamp is unique, so at most one
        ' row is expected.
        Return rangos.CargarDetPcPROVEEDORTIMBRADO_BUSCAR(1, proveedor).Select("NUMTIMBRADO = '" & timbrado & "'")
    End Function

    <Fact>
    Public Sub InsertarAgregaElTimbradoYAudita()
        Agregar(1, "T1001")
        Dim f = Buscar(1, "T1001").Single()
        Assert.Equal({1L, 500L}, {CLng(f("DESDENUMERO")), CLng(f("HASTANUMERO"))})
        ' The audit detail must hold NUMTIMBRADO=T1001 with its trailing space, and the key is the
        ' number of seeded supplier 1.
        Servidor.Auditada("PROVEEDORTIMBRADO", "NUMTIMBRADO=T1001 ", "NUMPROVEEDOR=P001", 1, 0, 0)
    End Sub

    <Fact>
    Public Sub ModificarCambiaNumerosValidezYEstadoYAudita()
        Agregar(1, "T2001")
        ' A last argument of 0 must show as ESTADOTIMBRADO NO, against the SI that Agregar's 1
        ' gives.
        Assert.True(rangos.ModificarPROVEEDORTIMBRADO(1, 1, "T2001", 501, 900, 7, "001-001", "2028-01-15", 0))
        Dim f = Buscar(1, "T2001").Single()
        Assert.Equal({501L, 900L}, {CLng(f("DESDENUMERO")), CLng(f("HASTANUMERO"))})
        Assert.Equal({"15/01/2028", "NO"}, {f("FECHAVALIDEZ"), f("ESTADOTIMBRADO")})
        Servidor.Auditada("PROVEEDORTIMBRADO", "NUMTIMBRADO=T2001 ", "NUMPROVEEDOR=P001", 0, 1, 0)
    End Sub

    <Fact>
    Public Sub EliminarQuitaElTimbradoYAudita()
        Agregar(1, "T3001")
        Assert.True(rangos.EliminarPROVEEDORTIMBRADO(1, 1, "T3001", 7, 1, 500, "2027-12-31", "001-001"))
        Assert.Empty(Buscar(1, "T3001"))
        Servidor.Auditada("PROVEEDORTIMBRADO", "NUMTIMBRADO=T3001 ", "NUMPROVEEDOR=P001", 0, 0, 1)
    End Sub

    <Fact>
    Public Sub CargarListaLosTimbradosDeLaEmpresaYBuscarLosDelProveedor()
        Agregar(1, "T4001")
        Agregar(2, "T4002")
        Dim lista = rangos.CargarDetPcPROVEEDORTIMBRADO(1, 1)
        Assert.True(Servidor.Cerrada(rangos))
        ' Skipping the first column and keeping only strings leaves the name and surname joined,
        ' the point of issue, the stamp, the date as dd/mm/yyyy, the state and the supplier
        ' number.
        Assert.Equal({"Ana Gomez", "001-001", "T4001", "31/12/2027", "SI", "P001"}, lista.Select("NUMTIMBRADO = 'T4001'").Single().ItemArray.Skip(1).Where(Function(v) TypeOf v Is String))
        ' A blank surname falls back to the first name.
        Assert.Equal("Luis", Buscar(2, "T4002").Single()("APELLIDO"))
        Assert.True(Servidor.Cerrada(rangos))
        ' Supplier 2's stamp must not appear in supplier 1's search.
        Assert.Empty(Buscar(1, "T4002"))
    End Sub
End Class
