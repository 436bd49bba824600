' Stores and reads numbering ranges in three SQL Server tables: DETPC rows keyed by IP, company,
' branch and comprobante code, RANGOSACTIVOS rows keyed by CODRANGO, and PROVEEDORTIMBRADO rows
' keyed by supplier, stamp number and point of issue. Each method opens the one shared connection
' sqlc through ser, fills the shared fields sql and cmd, and closes the connection through ser in
' a Finally, except Ultimo, which hands back an open reader. Writes run in a named ReadCommitted
' transaction and report failure as False. Writes to RANGOSACTIVOS and PROVEEDORTIMBRADO add an
' audit row before Commit. Since cmd, myTrans, dr and dt are instance fields, calls on one
' instance must not overlap.
Imports BD.ABD
Imports System.Data.SqlClient
Imports Funcion.Funcion

Public Class SentRangoComprobanteDetalle

    ''' <summary>
    ''' Used only for Descripcion_Tabla, which looks up the comprobante or supplier number that goes
    ''' into the audit text.
    ''' </summary>
    Dim funcion As New Funcion.Funcion
    ''' <summary>
    ''' Writes the audit rows; every write on RANGOSACTIVOS or PROVEEDORTIMBRADO calls it before
    ''' Commit, so an exception it throws rolls back the data change as well.
    ''' </summary>
    Dim auditoria As New SentAuditoria.Auditoria

    ''' <summary>
    ''' Opens and closes sqlc for every method through Abrir and Cerrar.
    ''' </summary>
    Dim ser As New BD.ABD

    ''' <summary>
    ''' The one connection every method uses; a method opens it at the start and closes it in its
    ''' Finally.
    ''' </summary>
    Dim sqlc As New SqlClient.SqlConnection

    ''' <summary>
    ''' The one command every method reuses, so each method sets Connection and CommandText again
    ''' and most clear Parameters before adding their own.
    ''' </summary>
    Dim cmd As New SqlClient.SqlCommand
    ''' <summary>
    ''' Holds the transaction of the latest write call, and each Rollback passes the same name that
    ''' its BeginTransaction used.
    ''' </summary>
    Dim myTrans As SqlClient.SqlTransaction
    Private sql As String

    Dim dtCodigo As New DataTable("CODIGO")
    Dim dtDescripcion As New DataTable("DESCRIPCION")
    ''' <summary>
    ''' Reader for the True/False checks, the maximum lookups and Ultimo; it is shared, so a reader
    ''' returned by Ultimo is replaced by the next call that reads.
    ''' </summary>
    Dim dr As SqlClient.SqlDataReader
    Dim da As SqlClient.SqlDataAdapter
    Dim ds As DataSet
    ''' <summary>
    ''' The one table that every Cargar method fills and returns, so all callers get the same object
    ''' and each load replaces the rows an earlier caller is holding.
    ''' </summary>
    Dim dt As New DataTable("Resultado")

    ''' <summary>
    ''' Turns a Nothing argument into an empty string, so a missing value is stored as '' and not as
    ''' NULL; AddWithValue sends a String value as text, and the server converts it for date or
    ''' numeric columns.
    ''' </summary>
    Private Sub AgregarParametro(ByVal nombre As String, ByVal valor As String)
        cmd.Parameters.AddWithValue(nombre, If(valor, ""))
    End Sub

#Region "Asiento PC"
    '#########################################################
    '#########################################################
    '###################### ASIENTO PC #######################
    '#########################################################
    '#########################################################
    Public Function Insertar(ByVal Codigo_Empresa As Long, ByVal Codigo_Sucursal As Long, _
                             ByVal Codigo_Ip As String, ByVal Codigo_Comprobante As Long, ByVal Rango1 As Long, _
                             ByVal Rango2 As Long, ByVal ULTIMO As Long, _
                             ByVal Impresora As String, ByVal Codigo_Usuario As Long, _
                             ByVal PuntoExp As String, ByVal NroTimbra As String, _
                             ByVal Fec_validez As String) As Boolean

        ' The connection must be open before BeginTransaction, and the command gets both the
        ' connection and the transaction before it runs.
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarDetPc")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try
            sql = ""
            ' The numeric codes go straight into the SQL text and the text values go in as
            ' parameters; with company 1 and branch 2 the text starts "VALUES ( 1, 2, @IP,".
            sql = "INSERT INTO DETPC(CODEMPRESA,CODSUCURSAL, IP," & _
            "CODCOMPROBANTE, RANGO1, RANGO2, ULTIMO, IMPRESORA,PUNTOEXPEDISION,NroTimbrado,FechaValidez) VALUES ( " & Codigo_Empresa & ", " & Codigo_Sucursal & ", " & _
            "@IP, " & Codigo_Comprobante & " ," & Rango1 & ", " & Rango2 & "," & ULTIMO & ",@IMPRESORA,@PUNTOEXP,@NROTIMBRADO,@FECHAVALIDEZ)"
            cmd.CommandText = sql
            ' The shared command still has the parameters of the last call, so they are removed
            ' before this insert adds its own.
            cmd.Parameters.Clear()
            AgregarParametro("@IP", Codigo_Ip)
            AgregarParametro("@IMPRESORA", Impresora)
            AgregarParametro("@PUNTOEXP", PuntoExp)
            AgregarParametro("@NROTIMBRADO", NroTimbra)
            AgregarParametro("@FECHAVALIDEZ", Fec_validez)

            cmd.ExecuteNonQuery()

            ' Commit comes only after ExecuteNonQuery returned, so a failed insert leaves no row.
            myTrans.Commit()

            Return True

        Catch ex As Exception
            ' A failed Rollback, for example on a connection that is already gone, is caught here
            ' so that the method still ends with False and the caller sees no exception.
            Try
                myTrans.Rollback("InsertarDetPc")
            Catch exc As SqlException
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            Return False


        Finally
            ' Runs after the Return in the Try as well, so the connection is closed on both
            ' success and failure.
            ser.Cerrar(sqlc)
        End Try
    End Function

#Region "Insertar RANGOSACTIVOS"
    ''' <summary>
    ''' Inserts a company-wide range with a new CODRANGO and writes its audit row, both in one
    ''' transaction; Codigo_Usuario and DESCOMPROBANTE are used only for the audit row.
    ''' </summary>
    Public Function InsertarRANGOSACTIVOS(ByVal Codigo_Empresa As Long, ByVal Codigo_Sucursal As Long, _
                              ByVal Codigo_Comprobante As Long, ByVal Rango1 As Long, _
                              ByVal Rango2 As Long, ByVal ULTIMO As Long, _
                              ByVal Impresora As String, ByVal Codigo_Usuario As Long, _
                              ByVal PuntoExp As String, ByVal NroTimbra As String, _
                              ByVal Fec_validez As String, ByVal Activo As Long, ByVal DESCOMPROBANTE As String, ByVal Fec_Inicio_validez As String) As Boolean

        ser.Abrir(sqlc)
        ' The transaction takes the name InsertarDetPc, and the Rollback below uses the same name.
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarDetPc")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try
            sql = ""
            ' The new CODRANGO is one more than the highest CODRANGO in the whole table, not per
            ' company or branch. For example, if the highest is 41 the new range gets 42, and an
            ' empty table gives 1. NUMERIC(9,0) caps it at 999999999. UPDLOCK and HOLDLOCK keep the
            ' read until Commit, so two inserts at once do not take the same CODRANGO.
            sql = "DECLARE @CODRANGO NUMERIC(9,0) SET @CODRANGO = (SELECT ISNULL(MAX(CODRANGO),0) + 1 FROM RANGOSACTIVOS WITH (UPDLOCK, HOLDLOCK))" & _
            "INSERT INTO RANGOSACTIVOS(CODRANGO,CODEMPRESA,CODSUCURSAL,CODCOMPROBANTE, RANGO1, RANGO2, ULTIMO, IMPRESORA,PUNTOEXPEDICION,NroTimbrado,FechaValidez,ACTIVO, FECHAINICIOVALIDEZ) VALUES (@CODRANGO, " & Codigo_Empresa & ", " & Codigo_Sucursal & "," & _
            " " & Codigo_Comprobante & " ," & Rango1 & ", " & Rango2 & "," & ULTIMO & ",@IMPRESORA,@PUNTOEXP,@NROTIMBRADO,@FECHAVALIDEZ," & Activo & ",@FECHAINICIOVALIDEZ)"
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            AgregarParametro("@IMPRESORA", Impresora)
            AgregarParametro("@PUNTOEXP", PuntoExp)
            AgregarParametro("@NROTIMBRADO", NroTimbra)
            AgregarParametro("@FECHAVALIDEZ", Fec_validez)
            AgregarParametro("@FECHAINICIOVALIDEZ", Fec_Inicio_validez)

            cmd.ExecuteNonQuery()
            ' Clears the insert parameters so that InsertarTabla gets the shared command, still
            ' bound to sqlc and myTrans, with no leftover @IMPRESORA or date values.
            cmd.Parameters.Clear()

            ' The audit flags are 1,0,0 here, 0,1,0 in the Modificar methods and 0,0,1 in the
            ' Eliminar methods; the detail text for Rango1 1 and Rango2 500 reads "  Rango1=1
            ' Rango2=500".
            auditoria.InsertarTabla("RANGOSACTIVOS", "NUMTIPOCOMPROBANTE=" & funcion.Descripcion_Tabla("NUMTIPOCOMPRO", "TIPOCOMPROBANTE", "CODCOMPROBANTE", Codigo_Comprobante, Codigo_Empresa), "cod_sucursal=" & Codigo_Sucursal & " cod_comprobante=" & Codigo_Comprobante & " descrip_comprobante=" & DESCOMPROBANTE & "" & "  Rango1=" & Rango1 & "  Rango2=" & Rango2 & "  FECHA_VALIDEZ=" & Fec_validez & "", 1, 0, 0, Codigo_Usuario, Codigo_Empresa, cmd)
            ' The insert and the audit row are committed together, so one cannot persist without
            ' the other.
            myTrans.Commit()

            Return True


        Catch ex As Exception
            Try
                myTrans.Rollback("InsertarDetPc")
            Catch exc As SqlException
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            Return False


        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Returns True when at least one DETPC row matches the IP, branch, company and comprobante
    ''' code, and False when none matches.
    ''' </summary>
    Public Function ExisteDetPc(ByVal Codigo_Ip As String, ByVal Codigo_Sucursal As Long, ByVal Codigo_Empresa As Long, ByVal Codigo_Comprobante As Long) As Boolean
        ser.Abrir(sqlc)

        sql = ""
        ' The SELECT has no FROM, so it always yields exactly one row; the count runs twice, once
        ' per CASE branch, and a count of 0 gives 'False' while 3 gives 'True'.
        sql = "select case when (SELECT count(*) as cantidad FROM DETPC where codempresa = " & Codigo_Empresa & " and ip = @IP and codsucursal = " & Codigo_Sucursal & " and codcomprobante = " & Codigo_Comprobante & ") <= 0  then 'False' when (SELECT count(*) as cantidad FROM DETPC where codempresa = " & Codigo_Empresa & " and ip = @IP and codsucursal = " & Codigo_Sucursal & " and codcomprobante = " & Codigo_Comprobante & ") > 0  then 'True' end as Existe "

        Try
            cmd.CommandText = sql
            cmd.Connection = sqlc
            cmd.Parameters.Clear()
            AgregarParametro("@IP", Codigo_Ip)
            ' cmd.Transaction is not set here, so the command still carries whatever transaction
            ' the last write left on it.
            dr = cmd.ExecuteReader
            Try
                dr.Read()

                ' Existe comes back as the text 'True' or 'False', not as a bit, so it is compared
                ' as a string.
                If dr.Item("Existe") = "True" Then
                    Return True
                Else
                    Return False
                End If

            Catch ex As Exception
            Finally
                ' The reader has to be closed before the connection, which is why this inner
                ' Finally closes it first.
                dr.Close()
                ser.Cerrar(sqlc)
            End Try


        Finally
            ' Also runs when ExecuteReader fails before the inner Try starts; after a successful
            ' read this is the second Cerrar on the same connection.
            ser.Cerrar(sqlc)
        End Try

    End Function

    ''' <summary>
    ''' Deletes the DETPC rows for one IP, company, branch and comprobante; if no row matches,
    ''' ExecuteNonQuery affects 0 rows and the method still returns True.
    ''' </summary>
    Public Function Eliminar(ByVal Codigo_Empresa As Long, ByVal Codigo_Sucursal As Long, ByVal Codigo_Ip As String, ByVal Codigo_Comprobante As Long) As Boolean

        ser.Abrir(sqlc)


        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarDetPc")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try

            sql = ""
            sql = "DELETE FROM DETPC WHERE IP = @IP AND CODEMPRESA = " & Codigo_Empresa & " AND CODSUCURSAL = " & Codigo_Sucursal & " AND CODCOMPROBANTE = " & Codigo_Comprobante & ""
            cmd.Connection = sqlc
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            AgregarParametro("@IP", Codigo_Ip)
            cmd.ExecuteNonQuery()

            myTrans.Commit()
            Return True

        Catch ex As Exception

            Try
                myTrans.Rollback("EliminarDetPc")
            Catch exc As SqlException
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try


            Return False

        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function
#Region "Eliminar MANEJO DE RANGOS ACTIVIOS"
    ''' <summary>
    ''' The DELETE matches on CODRANGO alone; every other argument only feeds the audit text.
    ''' </summary>
    Public Function EliminarRANGOSACTIVOS(ByVal Codigo_Empresa As Long, ByVal Codigo_Sucursal As Long, ByVal Codigo_Comprobante As Long, ByVal CODIGO_RANGO As Long, ByVal DESCOMPROBANTE As String, ByVal CODUSUARIO As Long, ByVal rango1 As Long, ByVal rango2 As Long, ByVal fecha_validez As String, ByVal fecha_Inicio_validez As String) As Boolean

        ser.Abrir(sqlc)


        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarDetPc")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try

            sql = ""
            ' CODRANGO is unique across the whole table because InsertarRANGOSACTIVOS takes the
            ' highest CODRANGO plus one, so this removes at most that one range.
            sql = "DELETE FROM RANGOSACTIVOS WHERE CODRANGO = " & CODIGO_RANGO & ""
            cmd.Connection = sqlc
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.ExecuteNonQuery()

            ' The audit row uses the delete flags 0,0,1, and after FECHA_VALIDEZ the start date
            ' and the end date are joined with no space between them.
            auditoria.InsertarTabla("RANGOSACTIVOS", "NUMTIPOCOMPROBANTE=" & funcion.Descripcion_Tabla("NUMTIPOCOMPRO", "TIPOCOMPROBANTE", "CODCOMPROBANTE", Codigo_Comprobante, Codigo_Empresa), "cod_sucursal=" & Codigo_Sucursal & " cod_comprobante=" & Codigo_Comprobante & "  descrip_comprobante=" & DESCOMPROBANTE & " Rango1=" & rango1 & " Rango2=" & rango2 & "  FECHA_VALIDEZ= " & fecha_Inicio_validez & fecha_validez & "", 0, 0, 1, CODUSUARIO, Codigo_Empresa, cmd)
            myTrans.Commit()

            Return True

        Catch ex As Exception

            Try
                myTrans.Rollback("EliminarDetPc")
            Catch exc As SqlException
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try


            Return False

        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Overwrites the range, last number, printer, point of issue, stamp and expiry date of the
    ''' DETPC rows for one IP, company, branch and comprobante; the key columns themselves are not
    ''' changed.
    ''' </summary>
    Public Function Modificar(ByVal Codigo_Empresa As Long, ByVal Codigo_Sucursal As Long, _
                              ByVal Codigo_Ip As String, ByVal Codigo_Comprobante As Long, _
                              ByVal Rango1 As Long, ByVal Rango2 As Long, ByVal ultimo As Long, _
                              ByVal Impresora As String, ByVal Codigo_Usuario As Long, _
                              ByVal PuntoExp As String, ByVal NroTimbra As String, _
                              ByVal Fec_validez As String) As Boolean

        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarPc")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try
            sql = ""
            sql = "UPDATE DETPC SET RANGO1 = " & Rango1 & ", RANGO2 = " & Rango2 & ",ULTIMO = " & ultimo & ", " & _
            "IMPRESORA = @IMPRESORA, PUNTOEXPEDISION = @PUNTOEXP, NroTimbrado = @NROTIMBRADO, FechaValidez = @FECHAVALIDEZ" & _
            " WHERE IP = @IP AND CODEMPRESA = " & Codigo_Empresa & " AND CODSUCURSAL = " & Codigo_Sucursal & " AND CODCOMPROBANTE = " & Codigo_Comprobante & ""
            cmd.Connection = sqlc
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            AgregarParametro("@IMPRESORA", Impresora)
            AgregarParametro("@PUNTOEXP", PuntoExp)
            AgregarParametro("@NROTIMBRADO", NroTimbra)
            AgregarParametro("@FECHAVALIDEZ", Fec_validez)
            ' @IP is added last, but SqlClient binds parameters by name, so their order does not
            ' matter.
            AgregarParametro("@IP", Codigo_Ip)
            cmd.ExecuteNonQuery()

            myTrans.Commit()
            Return True

        Catch ex As Exception
            ' The full exception text is shown in a message box before the rollback, and the
            ' method still returns False.
            MsgBox(ex.ToString)
            Try
                myTrans.Rollback("ModificarPc")
            Catch exc As SqlException
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            Return False

        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function
#Region "MODIFICAR RANGOS ACTIVOS"
    ''' <summary>
    ''' Finds the range by CODRANGO and can move it to another branch or comprobante code, but not
    ''' to another company.
    ''' </summary>
    Public Function ModificarRANGOSACTIVOS(ByVal Codigo_Empresa As Long, ByVal Codigo_Sucursal As Long, _
                              ByVal Codigo_Comprobante As Long, _
                              ByVal Rango1 As Long, ByVal Rango2 As Long, ByVal ultimo As Long, _
                              ByVal Impresora As String, ByVal Codigo_Usuario As Long, _
                              ByVal PuntoExp As String, ByVal NroTimbra As String, _
                              ByVal Fec_validez As String, ByVal Activo As Long, ByVal codRango As Long, ByVal DESCOMPROBANTE As String, ByVal Fec_Inicio_validez As String) As Boolean

        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarPc")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try
            sql = ""
            ' Activo is written as given; the list queries show 'SI' only for 1 and 'NO' for any
            ' other value.
            sql = "UPDATE RANGOSACTIVOS SET RANGO1 = " & Rango1 & ", RANGO2 = " & Rango2 & ",ULTIMO = " & ultimo & ", " & _
            "IMPRESORA = @IMPRESORA, PUNTOEXPEDICION = @PUNTOEXP, NroTimbrado = @NROTIMBRADO, FechaValidez = @FECHAVALIDEZ" & _
            ", CODSUCURSAL = " & Codigo_Sucursal & ", CODCOMPROBANTE = " & Codigo_Comprobante & ", ACTIVO = " & Activo & ", FECHAINICIOVALIDEZ = @FECHAINICIOVALIDEZ WHERE CODRANGO= " & codRango & ""
            cmd.Connection = sqlc
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            AgregarParametro("@IMPRESORA", Impresora)
            AgregarParametro("@PUNTOEXP", PuntoExp)
            AgregarParametro("@NROTIMBRADO", NroTimbra)
            AgregarParametro("@FECHAVALIDEZ", Fec_validez)
            AgregarParametro("@FECHAINICIOVALIDEZ", Fec_Inicio_validez)
            cmd.ExecuteNonQuery()
            ' The parameters are cleared before the audit call for the same reason as in
            ' InsertarRANGOSACTIVOS.
            cmd.Parameters.Clear()

            ' Uses the update flags 0,1,0, and the comprobante number for the audit text is looked
            ' up under the new Codigo_Comprobante.
            auditoria.InsertarTabla("RANGOSACTIVOS", "NUMTIPOCOMPROBANTE=" & funcion.Descripcion_Tabla("NUMTIPOCOMPRO", "TIPOCOMPROBANTE", "CODCOMPROBANTE", Codigo_Comprobante, Codigo_Empresa), "cod_sucursal=" & Codigo_Sucursal & " cod_comprobante=" & Codigo_Comprobante & "  descrip_comprobante=" & DESCOMPROBANTE & " Rango1=" & Rango1 & " Rango2=" & Rango2 & "  FECHA_VALIDEZ=" & Fec_validez & "", 0, 1, 0, Codigo_Usuario, Codigo_Empresa, cmd)
            myTrans.Commit()
            Return True

        Catch ex As Exception
            MsgBox(ex.ToString)
            Try
                myTrans.Rollback("ModificarPc")
            Catch exc As SqlException
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            Return False

        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Loads the DETPC rows of one IP in one company and branch, with the comprobante number and
    ''' description taken from TIPOCOMPROBANTE.
    ''' </summary>
    Public Function CargarDetPc(ByVal Codigo_empresa As Long, ByVal Codigo_Ip As String, ByVal Codigo_Sucursal As Long) As DataTable
        ' Only rows are cleared, so columns that an earlier Cargar query added to the shared table
        ' stay on it, and Fill adds any columns that are new.
        dt.Rows.Clear()

        ser.Abrir(sqlc)
        sql = ""

        ' The inner join drops DETPC rows whose CODCOMPROBANTE has no TIPOCOMPROBANTE row, and
        ' style 103 gives dates as dd/mm/yyyy; the alias PUNTOEXPEDICION hides the DETPC column
        ' name PUNTOEXPEDISION.
        sql = "SELECT ISNULL(D.CODCOMPROBANTE,0) AS CODCOMPROBANTE, RTRIM(T.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, RTRIM(T.DESCOMPROBANTE) AS DESCOMPROBANTE, RTRIM(D.IMPRESORA) AS IMPRESORA, D.RANGO1, D.RANGO2, D.ULTIMO, D.CODSUCURSAL, D.IP, ISNULL(RTRIM(D.PUNTOEXPEDISION),'') AS PUNTOEXPEDICION , ISNULL(RTRIM(D.NroTimbrado),'') AS NROTIMBRADO , ISNULL(CONVERT(VARCHAR(10), D.FechaValidez, 103),'') AS FECHAVALIDEZ FROM DETPC D INNER JOIN TIPOCOMPROBANTE T ON D.CODCOMPROBANTE = T.CODCOMPROBANTE WHERE D.CODEMPRESA = " & Codigo_empresa & " AND D.CODSUCURSAL = " & Codigo_Sucursal & "  AND D.IP = @IP"
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            AgregarParametro("@IP", Codigo_Ip)

            da = New SqlClient.SqlDataAdapter(cmd)
            ' The connection is already open, so Fill leaves it open and the Finally closes it.
            da.Fill(dt)

        Catch ex As Exception
            ' On error the user sees a message and the method still returns dt, which may be empty
            ' or only partly filled.
            MsgBox("Error en consulta a base de datos")

        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dt
    End Function

#Region "CARGAR RANGOS ACTIVOS"
    ''' <summary>
    ''' Returns every RANGOSACTIVOS row of the company with branch and comprobante details.
    ''' </summary>
    Public Function CargarDetPcRANGOSACTIVOS(ByVal Codigo_empresa As Long, ByVal Codigo_Sucursal As Long) As DataTable
        dt.Rows.Clear()

        ser.Abrir(sqlc)

        sql = ""
        ' The two SUCURSAL subqueries give NULL when no branch row matches and raise an error when
        ' more than one does; ACTIVO shows 'NO' for NULL as well as for 0.
        sql = "SELECT ISNULL(RA.CODCOMPROBANTE,0) AS CODCOMPROBANTE, RTRIM(T.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, RTRIM(T.DESCOMPROBANTE) AS DESCOMPROBANTE, ISNULL(RTRIM(RA.IMPRESORA),'') AS IMPRESORA, RA.RANGO1, RA.RANGO2, RA.ULTIMO, (SELECT DESSUCURSAL FROM SUCURSAL WHERE CODSUCURSAL = RA.CODSUCURSAL) AS DESCSUCURSAL,RA.CODSUCURSAL,(SELECT NUMSUCURSAL FROM SUCURSAL WHERE CODSUCURSAL = RA.CODSUCURSAL) AS NUMSUCURSAL, RA.IP, ISNULL(RTRIM(RA.PUNTOEXPEDICION),'') AS PUNTOEXPEDICION , ISNULL(RTRIM(RA.NroTimbrado),'') AS NROTIMBRADO , ISNULL(CONVERT(VARCHAR(10), RA.FechaValidez, 103),'') AS FECHAVALIDEZ, ISNULL(CONVERT(VARCHAR(10), RA.FECHAINICIOVALIDEZ, 103),'') AS FECHAINICIOVALIDEZ, CASE RA.ACTIVO WHEN 1 THEN 'SI' ELSE 'NO' END AS ACTIVO,RA.CODRANGO FROM RANGOSACTIVOS RA INNER JOIN TIPOCOMPROBANTE T ON RA.CODCOMPROBANTE = T.CODCOMPROBANTE WHERE RA.CODEMPRESA = " & Codigo_empresa & "/* AND RA.CODSUCURSAL = */"
        Try
            cmd.Connection = sqlc
            ' Parameters are not cleared, and the query uses none, so the command's leftover
            ' parameters are not referenced by the SQL.
            cmd.CommandText = sql

            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dt)

        Catch ex As Exception
            MsgBox("Error en consulta a base de datos")

        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Same columns as CargarDetPcRANGOSACTIVOS, narrowed to one CODRANGO of the company; an
    ''' unknown code gives an empty table.
    ''' </summary>
    Public Function CargarDetPcRANGOSACTIVOS_BUSCAR(ByVal Codigo_empresa As Long, ByVal Codigo_Rango As Long) As DataTable
        dt.Rows.Clear()

        ser.Abrir(sqlc)

        sql = ""
        sql = "SELECT ISNULL(RA.CODCOMPROBANTE,0) AS CODCOMPROBANTE, RTRIM(T.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, RTRIM(T.DESCOMPROBANTE) AS DESCOMPROBANTE, ISNULL(RTRIM(RA.IMPRESORA),'') AS IMPRESORA, RA.RANGO1, RA.RANGO2, RA.ULTIMO, (SELECT DESSUCURSAL FROM SUCURSAL WHERE CODSUCURSAL = RA.CODSUCURSAL) AS DESCSUCURSAL,RA.CODSUCURSAL,(SELECT NUMSUCURSAL FROM SUCURSAL WHERE CODSUCURSAL = RA.CODSUCURSAL) AS NUMSUCURSAL, RA.IP, ISNULL(RTRIM(RA.PUNTOEXPEDICION),'') AS PUNTOEXPEDICION , ISNULL(RTRIM(RA.NroTimbrado),'') AS NROTIMBRADO , ISNULL(CONVERT(VARCHAR(10), RA.FechaValidez, 103),'') AS FECHAVALIDEZ, ISNULL(CONVERT(VARCHAR(10), RA.FECHAINICIOVALIDEZ, 103),'') AS FECHAINICIOVALIDEZ, CASE RA.ACTIVO WHEN 1 THEN 'SI' ELSE 'NO' END AS ACTIVO,RA.CODRANGO FROM RANGOSACTIVOS RA INNER JOIN TIPOCOMPROBANTE T ON RA.CODCOMPROBANTE = T.CODCOMPROBANTE WHERE RA.CODEMPRESA = " & Codigo_empresa & " AND RA.CODRANGO = " & Codigo_Rango
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql

            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dt)

        Catch ex As Exception
            MsgBox("Error en consulta a base de datos")

        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dt
    End Function
#End Region

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '''''''''''''''''FUNCIONES PARA EL ULTIMO SELECCIONADO DE CADA COMPROBANTE''''''''''''''''''''''''''''''''
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    Public Function Ultimo(ByVal Codigo_comprobante As Long, ByVal Codigo_Ip As String, ByVal Codigo_empresa As Long, ByVal Codigo_Sucursal As Long) As SqlDataReader

        ' Returns the open reader with ULTIMO and IMPRESORA for one DETPC row; the empty Finally
        ' does not close anything, so the connection stays open until the caller is done with the
        ' reader and something closes it.
        ser.Abrir(sqlc)
        sql = ""
        ' A NULL ULTIMO comes back as 0 and a NULL printer as ''; when no row matches, the reader
        ' has no rows and Read returns False.
        sql = "SELECT ISNULL(D.ULTIMO,0) AS ULTIMO, ISNULL(RTRIM(D.IMPRESORA),'') AS IMPRESORA FROM DETPC D WHERE D.CODEMPRESA = " & Codigo_empresa & " AND D.CODSUCURSAL = " & Codigo_Sucursal & " AND D.IP = @IP AND D.CODCOMPROBANTE = " & Codigo_comprobante & ""
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            AgregarParametro("@IP", Codigo_Ip)
            dr = cmd.ExecuteReader
            Return dr

        Finally

        End Try


    End Function

    ''' <summary>
    ''' Sets only the last used number of the DETPC rows for one IP, company, branch and
    ''' comprobante; no matching row still gives True.
    ''' </summary>
    Public Function ModificarUltimo(ByVal Codigo_Empresa As Long, ByVal Codigo_Sucursal As Long, _
                                    ByVal Codigo_Ip As String, ByVal Codigo_Comprobante As Long, _
                                    ByVal ultimo As Long) As Boolean

        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarUltimoPc")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try
            sql = ""
            sql = "UPDATE DETPC SET ULTIMO = " & ultimo & _
                        " WHERE IP = @IP AND CODEMPRESA = " & Codigo_Empresa & " AND CODSUCURSAL = " & Codigo_Sucursal & " AND CODCOMPROBANTE = " & Codigo_Comprobante & ""
            cmd.CommandText = sql
            cmd.Connection = sqlc
            cmd.Parameters.Clear()
            AgregarParametro("@IP", Codigo_Ip)
            cmd.ExecuteNonQuery()

            myTrans.Commit()
            Return True

        Catch ex As Exception

            Try
                myTrans.Rollback("ModificarUltimoPc")
            Catch exc As SqlException
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            Return False

        Finally
            ser.Cerrar(sqlc)
        End Try

    End Function

    ''' <summary>
    ''' Stores the discount, its total and the user who set it on the matching DETPC rows;
    ''' MaximoDescuento reads TOTALDESCUENTO back.
    ''' </summary>
    Public Function ModificarDescuento(ByVal Codigo_Empresa As Long, ByVal Codigo_Sucursal As Long, ByVal Codigo_Ip As String, ByVal Codigo_Comprobante As Long, ByVal descuento As String, ByVal totaldescuento As String, ByVal Codigo_Usuario As Long) As Boolean

        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarDescuento")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try
            sql = ""
            ' descuento and totaldescuento arrive as text parameters, so the server converts them
            ' to the column types, and text it cannot convert makes the update fail, roll back and
            ' return False.
            sql = "UPDATE DETPC SET DESCUENTO = @DESCUENTO, TOTALDESCUENTO = @TOTALDESCUENTO, USUDESCUENTO =  " & Codigo_Usuario & _
                        " WHERE IP = @IP AND CODEMPRESA = " & Codigo_Empresa & " AND CODSUCURSAL = " & Codigo_Sucursal & " AND CODCOMPROBANTE = " & Codigo_Comprobante & ""
            cmd.CommandText = sql
            cmd.Connection = sqlc
            cmd.Parameters.Clear()
            AgregarParametro("@DESCUENTO", descuento)
            AgregarParametro("@TOTALDESCUENTO", totaldescuento)
            AgregarParametro("@IP", Codigo_Ip)
            cmd.ExecuteNonQuery()

            myTrans.Commit()
            Return True

        Catch ex As Exception

            Try
                myTrans.Rollback("ModificarDescuento")
            Catch exc As SqlException
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            Return False

        Finally
            ser.Cerrar(sqlc)
        End Try

    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '''''''''''''''''''''''''''''''''''''''''''INGRESOS POR PC QUE NO SON ACTIVOS'''''''''''''
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    Public Function ActivoDetPc(ByVal Codigo_Ip As String, ByVal Codigo_Sucursal As Long, ByVal Codigo_Empresa As Long, ByVal Codigo_Comprobante As Long) As Boolean

        ' Returns True when a DETPC row exists for the IP, branch, company and comprobante with
        ' ACTIVO = 1.
        ser.Abrir(sqlc)

        sql = ""
        ' Same one-row CASE as ExisteDetPc with activo=1 added, so a row with ACTIVO 0 or NULL
        ' counts as not active.
        sql = "select case when (SELECT count(*) as cantidad FROM DETPC where codempresa = " & Codigo_Empresa & " and ip = @IP and codsucursal = " & Codigo_Sucursal & " and codcomprobante = " & Codigo_Comprobante & " and activo=1) <= 0  then 'False' when (SELECT count(*) as cantidad FROM DETPC where codempresa = " & Codigo_Empresa & " and ip = @IP and codsucursal = " & Codigo_Sucursal & " and codcomprobante = " & Codigo_Comprobante & " and activo=1) > 0  then 'True' end as Existe "

        Try
            cmd.CommandText = sql
            cmd.Connection = sqlc
            cmd.Parameters.Clear()
            AgregarParametro("@IP", Codigo_Ip)
            ' Any exception while reading is swallowed by the empty Catch below, and the function
            ' then reaches its end and returns the Boolean default False.
            dr = cmd.ExecuteReader
            Try
                dr.Read()

                If dr.Item("Existe") = "True" Then
                    Return True
                Else
                    Return False
                End If

            Catch ex As Exception
            Finally
                dr.Close()
                ser.Cerrar(sqlc)
            End Try


        Finally
            ser.Cerrar(sqlc)
        End Try

    End Function

    ''' <summary>
    ''' Same check as ActivoDetPc, but across every comprobante code of the IP in that branch and
    ''' company.
    ''' </summary>
    Public Function ActivoDetPc_sincomprobante(ByVal Codigo_Ip As String, ByVal Codigo_Sucursal As Long, ByVal Codigo_Empresa As Long) As Boolean

        ser.Abrir(sqlc)

        sql = ""
        sql = "select case when (SELECT count(*) as cantidad FROM DETPC where codempresa = " & Codigo_Empresa & " and ip = @IP and codsucursal = " & Codigo_Sucursal & " and activo=1) <= 0  then 'False' when (SELECT count(*) as cantidad FROM DETPC where codempresa = " & Codigo_Empresa & " and ip = @IP and codsucursal = " & Codigo_Sucursal & " and activo=1) > 0  then 'True' end as Existe "

        Try
            cmd.CommandText = sql
            cmd.Connection = sqlc
            cmd.Parameters.Clear()
            AgregarParametro("@IP", Codigo_Ip)
            dr = cmd.ExecuteReader
            Try
                dr.Read()

                If dr.Item("Existe") = "True" Then
                    Return True
                Else
                    Return False
                End If

            Catch ex As Exception
            Finally
                dr.Close()
                ser.Cerrar(sqlc)
            End Try


        Finally
            ser.Cerrar(sqlc)
        End Try

    End Function


    ''' <summary>
    ''' Sets ACTIVO on the DETPC rows of one IP; a Codigo_Comprobante of 0 or less applies the
    ''' change to every comprobante of that IP in the branch.
    ''' </summary>
    Public Function ModificarActivoDetpc(ByVal Codigo_Empresa As Long, ByVal Codigo_Sucursal As Long, _
                                    ByVal Codigo_Ip As String, ByVal Codigo_Comprobante As Long, _
                                    ByVal Codigo_Usuario As Long, ByVal activo As Long) As Boolean

        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarActivoDetpc")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try
            ' Only activo values 0 and 1 build a statement here.
            Select Case activo

                Case 0
                    sql = ""
                    If Codigo_Comprobante > 0 Then
                        ' Setting ACTIVO to 0 also zeroes DESCUENTO and TOTALDESCUENTO and clears
                        ' USUDESCUENTO, so a discount set through ModificarDescuento does not
                        ' survive a deactivation.
                        sql = "UPDATE DETPC SET ACTIVO = " & activo & ", DESCUENTO = 0, TOTALDESCUENTO = 0, USUDESCUENTO = NULL" & _
                                    " WHERE IP = @IP AND CODEMPRESA = " & Codigo_Empresa & " AND CODSUCURSAL = " & Codigo_Sucursal & " AND CODCOMPROBANTE = " & Codigo_Comprobante & ""
                    Else
                        sql = "UPDATE DETPC SET ACTIVO = " & activo & ", DESCUENTO = 0, TOTALDESCUENTO = 0, USUDESCUENTO = NULL" & _
                        " WHERE IP = @IP AND CODEMPRESA = " & Codigo_Empresa & " AND CODSUCURSAL = " & Codigo_Sucursal & " "
                    End If
                Case 1
                    sql = ""
                    If Codigo_Comprobante > 0 Then
                        ' Setting ACTIVO to 1 leaves the discount columns as they are.
                        sql = "UPDATE DETPC SET ACTIVO = " & activo & _
                                    " WHERE IP = @IP AND CODEMPRESA = " & Codigo_Empresa & " AND CODSUCURSAL = " & Codigo_Sucursal & " AND CODCOMPROBANTE = " & Codigo_Comprobante & ""
                    Else
                        sql = "UPDATE DETPC SET ACTIVO = " & activo & _
                                    " WHERE IP = @IP AND CODEMPRESA = " & Codigo_Empresa & " AND CODSUCURSAL = " & Codigo_Sucursal & " "
                    End If

            End Select
            cmd.CommandText = sql
            cmd.Connection = sqlc
            cmd.Parameters.Clear()
            AgregarParametro("@IP", Codigo_Ip)
            cmd.ExecuteNonQuery()

            myTrans.Commit()
            Return True

        Catch ex As Exception

            Try
                myTrans.Rollback("ModificarActivoDetpc")
            Catch exc As SqlException
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            Return False

        Finally
            ser.Cerrar(sqlc)
        End Try

    End Function

    ''' <summary>
    ''' Runs the same query as ActivoDetPc_sincomprobante, returning True if any active DETPC row
    ''' exists for the IP in that branch and company.
    ''' </summary>
    Public Function ActivoPc(ByVal Codigo_Ip As String, ByVal Codigo_Sucursal As Long, ByVal Codigo_Empresa As Long) As Boolean

        ser.Abrir(sqlc)

        sql = ""
        sql = "select case when (SELECT count(*) as cantidad FROM DETPC where codempresa = " & Codigo_Empresa & " and ip = @IP and codsucursal = " & Codigo_Sucursal & " and activo=1) <= 0  then 'False' when (SELECT count(*) as cantidad FROM DETPC where codempresa = " & Codigo_Empresa & " and ip = @IP and codsucursal = " & Codigo_Sucursal & " and activo=1) > 0  then 'True' end as Existe "

        Try
            cmd.CommandText = sql
            cmd.Connection = sqlc
            cmd.Parameters.Clear()
            AgregarParametro("@IP", Codigo_Ip)
            dr = cmd.ExecuteReader
            Try
                dr.Read()

                If dr.Item("Existe") = "True" Then
                    Return True
                Else
                    Return False
                End If

            Catch ex As Exception
            Finally
                dr.Close()
                ser.Cerrar(sqlc)
            End Try


        Finally
            ser.Cerrar(sqlc)
        End Try

    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '''''''''''''''''''''''''''''''''''''''''''''FUNCIONES EXTRAS'''''''''''''''''''''''''''''''''''''
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function MaximoDescuento(ByVal Codigo_comprobante As Long, ByVal Codigo_Ip As String, ByVal Codigo_empresa As Long, ByVal Codigo_Sucursal As Long) As Decimal

        ' Returns TOTALDESCUENTO for one DETPC row, or 0 when the column is NULL.
        ser.Abrir(sqlc)
        sql = ""
        sql = "SELECT ISNULL(D.TOTALDESCUENTO,0) AS MAXIMO FROM DETPC D WHERE D.CODEMPRESA = " & Codigo_empresa & " AND D.CODSUCURSAL = " & Codigo_Sucursal & " AND D.IP = @IP AND D.CODCOMPROBANTE = " & Codigo_comprobante & ""
        Try
            cmd.CommandText = sql
            cmd.Connection = sqlc
            cmd.Parameters.Clear()
            AgregarParametro("@IP", Codigo_Ip)
            dr = cmd.ExecuteReader
            ' With no matching row Read returns False and reading the item throws; there is no
            ' Catch, so the exception reaches the caller after the Finally has closed the reader
            ' and the connection.
            dr.Read()
            ' The item is an Object and is converted to Decimal on return.
            Return dr.Item("maximo")

        Finally
            If dr IsNot Nothing Then dr.Close()
            ser.Cerrar(sqlc)
        End Try

    End Function

    ''' <summary>
    ''' Same lookup as MaximoDescuento, for TOTALCOMISION, with the same behaviour when no row
    ''' matches.
    ''' </summary>
    Public Function MaximaComision(ByVal Codigo_comprobante As Long, ByVal Codigo_Ip As String, ByVal Codigo_empresa As Long, ByVal Codigo_Sucursal As Long) As Decimal

        ser.Abrir(sqlc)
        sql = ""
        sql = "SELECT isnull(D.TOTALCOMISION,0) AS MAXIMO FROM DETPC D WHERE D.codempresa = " & Codigo_empresa & " And D.CODSUCURSAL = " & Codigo_Sucursal & " AND D.IP = @IP AND D.CODCOMPROBANTE = " & Codigo_comprobante & ""
        Try
            cmd.CommandText = sql
            cmd.Connection = sqlc
            cmd.Parameters.Clear()
            AgregarParametro("@IP", Codigo_Ip)
            dr = cmd.ExecuteReader
            dr.Read()
            Return dr.Item("maximo")

        Finally
            If dr IsNot Nothing Then dr.Close()
            ser.Cerrar(sqlc)
        End Try
    End Function
#Region "PROVEEDOR TIMBRADO"
    ''' <summary>
    ''' Inserts a supplier stamp range and writes its audit row in one transaction; Estado goes into
    ''' ESTADOTIMBRADO, which the lists show as 'SI' only for 1.
    ''' </summary>
    Public Function InsertarPROVEEDORTIMBRADO(ByVal Codigo_Empresa As Long, ByVal Codigo_Proveedor As Long, ByVal NroTimbrado As String, ByVal DesdeNumero As Long, ByVal HastaNumero As Long, ByVal Codigo_Usuario As Long, ByVal PuntoExp As String, ByVal Fec_validez As String, ByVal Estado As Long) As Boolean

        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarDetPc")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try
            sql = ""
            sql = "/*DECLARE @CODRANGO NUMERIC(9,0)*/" & _
            " /*SET @CODRANGO = (SELECT ISNULL(MAX(CODRANGO),0) + 1 FROM RANGOSACTIVOS )*/" & _
            "INSERT INTO PROVEEDORTIMBRADO(CODEMPRESA, CODPROVEEDOR, NUMTIMBRADO, FECHAVALIDEZ, DESDENUMERO, HASTANUMERO, PUNTOEXPEDICION, ESTADOTIMBRADO) VALUES (" & _
            "/*@CODRANGO,*/ " & Codigo_Empresa & ", " & Codigo_Proveedor & " ,@NUMTIMBRADO, @FECHAVALIDEZ, " & DesdeNumero & ", " & HastaNumero & ",@PUNTOEXP," & Estado & ")"
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            AgregarParametro("@NUMTIMBRADO", NroTimbrado)
            AgregarParametro("@FECHAVALIDEZ", Fec_validez)
            AgregarParametro("@PUNTOEXP", PuntoExp)

            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()

            ' The audit key is NUMPROVEEDOR, looked up in PROVEEDOR by CODPROVEEDOR and company;
            ' the insert flags are 1,0,0.
            auditoria.InsertarTabla("PROVEEDORTIMBRADO", "NUMPROVEEDOR=" & funcion.Descripcion_Tabla("NUMPROVEEDOR", "PROVEEDOR", "CODPROVEEDOR", Codigo_Proveedor, Codigo_Empresa), "  DESDENUMERO=" & DesdeNumero & "  HASTANUMERO=" & HastaNumero & "  NUMTIMBRADO=" & NroTimbrado & "  FECHAVALIDEZ=" & Fec_validez & "  PUNTOEXPEDICION=" & PuntoExp & "", 1, 0, 0, Codigo_Usuario, Codigo_Empresa, cmd)

            myTrans.Commit()

            Return True


        Catch ex As Exception
            Try
                myTrans.Rollback("InsertarDetPc")
            Catch exc As SqlException
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            Return False


        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function
    ''' <summary>
    ''' Updates a stamp range found by supplier, stamp number and point of issue; Codigo_Empresa is
    ''' used only for the audit lookup.
    ''' </summary>
    Public Function ModificarPROVEEDORTIMBRADO(ByVal Codigo_Empresa As Long, ByVal Codigo_Proveedor As Long, ByVal NroTimbrado As String, ByVal DesdeNumero As Long, ByVal HastaNumero As Long, ByVal Codigo_Usuario As Long, ByVal PuntoExp As String, ByVal Fec_validez As String, ByVal Estado As Long) As Boolean

        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarPc")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try
            sql = ""
            ' @PUNTOEXP appears both in SET and in WHERE, so a row is found by its point of issue
            ' and set to that same value, which means this call cannot move a stamp to another
            ' point.
            sql = "UPDATE PROVEEDORTIMBRADO SET DESDENUMERO = " & DesdeNumero & ", HASTANUMERO = " & HastaNumero & ",PUNTOEXPEDICION = @PUNTOEXP, FECHAVALIDEZ = @FECHAVALIDEZ, ESTADOTIMBRADO = " & Estado & _
            " WHERE CODPROVEEDOR= " & Codigo_Proveedor & _
            " AND NUMTIMBRADO= @NUMTIMBRADO" & _
            " AND PUNTOEXPEDICION= @PUNTOEXP"
            cmd.Connection = sqlc
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            AgregarParametro("@PUNTOEXP", PuntoExp)
            AgregarParametro("@FECHAVALIDEZ", Fec_validez)
            AgregarParametro("@NUMTIMBRADO", NroTimbrado)
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()

            ' The update flags are 0,1,0, and the audit text records the new bounds, expiry date
            ' and point of issue.
            auditoria.InsertarTabla("PROVEEDORTIMBRADO", "NUMPROVEEDOR=" & funcion.Descripcion_Tabla("NUMPROVEEDOR", "PROVEEDOR", "CODPROVEEDOR", Codigo_Proveedor, Codigo_Empresa), "  DESDENUMERO=" & DesdeNumero & "  HASTANUMERO=" & HastaNumero & "  NUMTIMBRADO=" & NroTimbrado & "  FECHAVALIDEZ=" & Fec_validez & "  PUNTOEXPEDICION=" & PuntoExp & "", 0, 1, 0, Codigo_Usuario, Codigo_Empresa, cmd)

            myTrans.Commit()

            Return True

        Catch ex As Exception
            MsgBox(ex.ToString)
            Try
                myTrans.Rollback("ModificarPc")
            Catch exc As SqlException
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            Return False

        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function
    ''' <summary>
    ''' Deletes by supplier, stamp number and point of issue; the range bounds and the expiry date
    ''' only feed the audit text.
    ''' </summary>
    Public Function EliminarPROVEEDORTIMBRADO(ByVal Codigo_Empresa As Long, ByVal Codigo_Proveedor As Long, ByVal NroTimbrado As String, ByVal CODUSUARIO As Long, ByVal DesdeNumero As Long, ByVal HastaNumero As Long, ByVal fecha_validez As String, ByVal PuntoExp As String) As Boolean

        ser.Abrir(sqlc)

        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarDetPc")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try

            sql = ""
            sql = "DELETE FROM PROVEEDORTIMBRADO WHERE CODPROVEEDOR = " & Codigo_Proveedor & " AND NUMTIMBRADO = @NUMTIMBRADO AND PUNTOEXPEDICION = @PUNTOEXP"
            cmd.Connection = sqlc
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            AgregarParametro("@NUMTIMBRADO", NroTimbrado)
            AgregarParametro("@PUNTOEXP", PuntoExp)
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()

            ' The delete flags are 0,0,1, and unlike the insert and update audits, the point of
            ' issue is not written into the detail text.
            auditoria.InsertarTabla("PROVEEDORTIMBRADO", "NUMPROVEEDOR=" & funcion.Descripcion_Tabla("NUMPROVEEDOR", "PROVEEDOR", "CODPROVEEDOR", Codigo_Proveedor, Codigo_Empresa), "  DESDENUMERO=" & DesdeNumero & "  HASTANUMERO=" & HastaNumero & "  NUMTIMBRADO=" & NroTimbrado & "  FECHAVALIDEZ=" & fecha_validez & "", 0, 0, 1, CODUSUARIO, Codigo_Empresa, cmd)
            myTrans.Commit()


            Return True

        Catch ex As Exception

            Try
                myTrans.Rollback("EliminarDetPc")
            Catch exc As SqlException
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try

            Return False

        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function
    ''' <summary>
    ''' Lists every supplier stamp range of the company together with the supplier name and number.
    ''' </summary>
    Public Function CargarDetPcPROVEEDORTIMBRADO(ByVal Codigo_empresa As Long, ByVal Codigo_Sucursal As Long) As DataTable
        dt.Rows.Clear()

        ser.Abrir(sqlc)

        sql = ""
        ' NOMBRE 'X' and APELLIDO 'Y' give 'X Y'; if either is NULL the joined value is NULL under
        ' SQL Server's default null handling, and ISNULL then returns ''.
        sql = "SELECT ISNULL(PT.CODPROVEEDOR,0) AS CODPROVEEDOR, ISNULL(RTRIM(P.NOMBRE)+' '+RTRIM(P.APELLIDO),'') AS APELLIDO, PT.DESDENUMERO, PT.HASTANUMERO, ISNULL(RTRIM(PT.PUNTOEXPEDICION),'') AS PUNTOEXPEDICION , ISNULL(RTRIM(PT.NUMTIMBRADO),'') AS NUMTIMBRADO , ISNULL(CONVERT(VARCHAR(10), PT.FECHAVALIDEZ, 103),'') AS FECHAVALIDEZ, CASE PT.ESTADOTIMBRADO WHEN 1 THEN 'SI' ELSE 'NO' END AS ESTADOTIMBRADO, P.NUMPROVEEDOR AS NUMPROVEEDOR FROM PROVEEDORTIMBRADO PT INNER JOIN PROVEEDOR P ON PT.CODPROVEEDOR = P.CODPROVEEDOR WHERE PT.CODEMPRESA = " & Codigo_empresa
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql

            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dt)

        Catch ex As Exception
            MsgBox("Error en consulta a base de datos")

        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Lists the stamp ranges of one supplier in the company, with the name column built
    ''' differently from the full list.
    ''' </summary>
    Public Function CargarDetPcPROVEEDORTIMBRADO_BUSCAR(ByVal Codigo_empresa As Long, ByVal Codigo_Proveedor As Long) As DataTable
        dt.Rows.Clear()

        ser.Abrir(sqlc)

        sql = ""
        ' APELLIDO shows the trimmed surname, or the trimmed first name when the surname is blank;
        ' a NULL surname fails the = '' test and returns NULL.
        sql = "SELECT PT.CODPROVEEDOR AS CODPROVEEDOR, CASE WHEN RTRIM(LTRIM(P.APELLIDO))= '' THEN RTRIM(LTRIM(P.NOMBRE)) ELSE RTRIM(LTRIM(P.APELLIDO)) END AS APELLIDO, ISNULL(RTRIM(PT.PUNTOEXPEDICION),'') AS PUNTOEXPEDICION, ISNULL(RTRIM(PT.NUMTIMBRADO),'') AS NUMTIMBRADO, ISNULL(CONVERT(VARCHAR(10), PT.FECHAVALIDEZ, 103),'') AS FECHAVALIDEZ, PT.DESDENUMERO, PT.HASTANUMERO, CASE PT.ESTADOTIMBRADO WHEN 1 THEN 'SI' ELSE 'NO' END AS ESTADOTIMBRADO, RTRIM(P.NUMPROVEEDOR) AS NUMPROVEEDOR FROM PROVEEDORTIMBRADO PT INNER JOIN PROVEEDOR P ON PT.CODPROVEEDOR = P.CODPROVEEDOR WHERE PT.CODEMPRESA = " & Codigo_empresa & " AND PT.CODPROVEEDOR = " & Codigo_Proveedor
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql

            da = New SqlClient.SqlDataAdapter(cmd)
            ' Fills the same shared dt that the other Cargar methods use, after its rows were
            ' cleared above.
            da.Fill(dt)

        Catch ex As Exception
            MsgBox("Error en consulta a base de datos")

        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dt
    End Function
#End Region
#End Region

End Class
