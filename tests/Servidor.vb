Imports System.IO

''' <summary>
''' Starts the SQL Server stand-in of stubs/ on the port of the Conexion setting, with a fresh
''' database that holds the library's schema, and stops it when the tests end.
''' </summary>
Public Class Servidor
    Implements IDisposable

    Dim proceso As Process

    Public Sub New()
        Dim puerto = New SqlConnectionStringBuilder(Cadena()).DataSource.Split(","c)(1)
        Dim salida = New FileInfo(New Uri(GetType(Servidor).Assembly.CodeBase).LocalPath).Directory
        Dim raiz = salida
        While Not Directory.Exists(Path.Combine(raiz.FullName, "stubs"))
            raiz = raiz.Parent
        End While
        Dim servidor = Path.Combine(raiz.FullName, "stubs", "SqlServer", "bin", salida.Parent.Name, "net10.0", "SqlServer.dll")
        Dim base = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".db")
        Dim inicio As New ProcessStartInfo("dotnet", String.Format("""{0}"" {1} ""{2}"" ""{3}""", servidor, puerto, base, Path.Combine(raiz.FullName, "src", "Esquema.sql")))
        inicio.UseShellExecute = False
        inicio.RedirectStandardOutput = True
        proceso = Process.Start(inicio)
        If proceso.StandardOutput.ReadLine() Is Nothing Then Throw New InvalidOperationException("the SQL Server stand-in did not start")
        ' The catalog rows the tests need: company 1, one branch, two receipt types, two suppliers.
        Sql("INSERT INTO SUCURSAL (CODSUCURSAL, CODEMPRESA, NUMSUCURSAL, DESSUCURSAL) VALUES (@P0, @P1, @P2, @P3)", 1, 1, "001", "Casa central")
        Sql("INSERT INTO TIPOCOMPROBANTE (CODCOMPROBANTE, CODEMPRESA, NUMTIPOCOMPRO, DESCOMPROBANTE) VALUES (@P0, @P1, @P2, @P3)", 1, 1, "FC", "Factura contado")
        Sql("INSERT INTO TIPOCOMPROBANTE (CODCOMPROBANTE, CODEMPRESA, NUMTIPOCOMPRO, DESCOMPROBANTE) VALUES (@P0, @P1, @P2, @P3)", 2, 1, "FCR", "Factura credito")
        Sql("INSERT INTO PROVEEDOR (CODPROVEEDOR, CODEMPRESA, NUMPROVEEDOR, NOMBRE, APELLIDO) VALUES (@P0, @P1, @P2, @P3, @P4)", 1, 1, "P001", "Ana", "Gomez")
        Sql("INSERT INTO PROVEEDOR (CODPROVEEDOR, CODEMPRESA, NUMPROVEEDOR, NOMBRE, APELLIDO) VALUES (@P0, @P1, @P2, @P3, @P4)", 2, 1, "P002", "Luis", "")
    End Sub

    Public Shared Function Cadena() As String
        Return ConfigurationManager.ConnectionStrings("Conexion").ConnectionString
    End Function

    ''' <summary>Runs one statement with its values as @P0, @P1, ... and returns its rows.</summary>
    Public Shared Function Sql(ByVal sentencia As String, ByVal ParamArray valores As Object()) As DataTable
        Using cmd As New SqlCommand(sentencia, New SqlConnection(Cadena()))
            For i = 0 To valores.Length - 1
                cmd.Parameters.AddWithValue("@P" & i, CStr(valores(i)))
            Next
            Dim tabla As New DataTable
            Call New SqlDataAdapter(cmd).Fill(tabla)
            Return tabla
        End Using
    End Function

    ''' <summary>Asserts that the table has one audit row with these flags whose detail holds the text, with its key and user 7.</summary>
    Public Shared Sub Auditada(ByVal tabla As String, ByVal texto As String, ByVal clave As String, ByVal inserta As Integer, ByVal modifica As Integer, ByVal elimina As Integer)
        Dim a = Sql("SELECT CLAVE, CODUSUARIO FROM AUDITORIA WHERE TABLA = @P0 AND DETALLE LIKE @P1 AND INSERTA = @P2 AND MODIFICA = @P3 AND ELIMINA = @P4", tabla, "%" & texto & "%", inserta, modifica, elimina).Rows.Cast(Of DataRow).Single()
        Assert.Equal({clave, "7"}, {a("CLAVE"), CStr(a("CODUSUARIO"))})
    End Sub

    ''' <summary>Whether the instance's own connection is closed, as every call but Ultimo leaves it.</summary>
    Public Shared Function Cerrada(ByVal rangos As SentRangoComprobanteDetalle) As Boolean
        Return GetType(SentRangoComprobanteDetalle).GetField("sqlc", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(rangos).State = ConnectionState.Closed
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        SqlConnection.ClearAllPools()
        proceso.Kill()
    End Sub
End Class

<CollectionDefinition("Servidor")>
Public Class ColeccionServidor
    Implements ICollectionFixture(Of Servidor)
End Class
