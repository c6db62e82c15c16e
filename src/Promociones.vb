' Queries promotion rules stored in SQL Server for one company. It lists product or subcategory
' codes to step through, loads their descriptions and saved promotions, checks whether a promotion
' or an identical tier already exists, and finds the tier that applies to a sale. Each method gets
' its connection from ser.Abrir, runs its statement through the shared cmd, dr or da fields, and
' passes the connection to ser.Cerrar. The exceptions are the three methods that return a reader:
' they open it with CommandBehavior.CloseConnection, so closing the reader ends the connection.
' Wherever tipoPromo appears, 0 selects the product form of a query and any other value selects
' the subcategory form.
Imports System.Data.SqlClient
Imports System.Management
Imports System.Globalization
Public Class Promociones
    ''' <summary>
    ''' Every method uses this helper's Abrir result as its connection. The Existe methods,
    ''' drProductos and both EnPromocion readers assign a fresh BD.ABD here before opening.
    ''' DsRecorrerCodigo, DsRecorrerDescripcion and CargarPROMOCIONES reuse whatever instance is
    ''' current.
    ''' </summary>
    Dim ser As New BD.ABD
    Dim sentfuncion As New Funcion.Funcion
    Dim auditoria As New VelneLin.Auditoria
    ''' <summary>
    ''' Holds the statement text built by the methods that assemble it before running.
    ''' DsRecorrerDescripcion and CargarPROMOCIONES pass their text straight to the adapter and
    ''' leave this field unchanged.
    ''' </summary>
    Dim sql As String
    ''' <summary>
    ''' These fields hold the objects of the latest call, and each method reassigns the ones it
    ''' uses. A DataSet already returned to a caller therefore keeps its data even after ds is
    ''' pointed at a newer one.
    ''' </summary>
    Private cmd As SqlCommand
    Private ds As DataSet
    Private dr As SqlDataReader
    Private da As SqlDataAdapter
    Private cnn As SqlConnection
    Private myTrans As SqlTransaction
    Dim strFecha As String
    Dim formato As New CultureInfo("es-PY", True)
    Dim fecha, b As Date

    ''' <summary>
    ''' Returns a one-column DataSet with every product code (tipoPromo 0) or every subcategory code
    ''' (any other value) of the company, for a caller to iterate. A company with no rows still gets
    ''' a table, just an empty one.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal empcodigo As Long, Optional ByVal tipoPromo As Long = 0) As DataSet
        cnn = ser.Abrir
        ' Any nonzero tipoPromo, including a negative one, reads the subcategory table.
        If (tipoPromo = 0) Then
            sql = "SELECT CODPRODUCTO FROM PRODUCTOS WHERE CODEMPRESA = " & empcodigo & ""
        Else
            sql = "SELECT CODSUBCATEGORIA FROM SUBCATEGORIAPRODUCTO WHERE CODEMPRESA = " & empcodigo & ""
        End If
        da = New SqlDataAdapter(sql, cnn)
        ds = New DataSet
        ' cnn is already open from ser.Abrir, so Fill leaves it open afterwards; that is why the
        ' connection is then passed to ser.Cerrar, and the DataSet is used disconnected.
        da.Fill(ds)
        ser.Cerrar(cnn)
        Return ds
    End Function
    ''' <summary>
    ''' Loads one product or subcategory by code, limited to the company, as four columns: the code,
    ''' its number or barcode, its description, and CODIGOORIGINAL. The first three column names
    ''' differ between the branches, so a caller reads them according to the tipoPromo it passed. An
    ''' unknown code yields an empty table.
    ''' </summary>
    Public Function DsRecorrerDescripcion(ByVal codigo_de_busqueda As Long, ByVal empcodigo As Long, Optional ByVal tipoPromo As Long = 0) As DataSet
        cnn = ser.Abrir
        If (tipoPromo = 0) Then
            ' RTRIM strips trailing blanks, so a padded value such as 'ABC   ' comes back as
            ' 'ABC'.
            da = New SqlDataAdapter("SELECT CODPRODUCTO, RTRIM(CODIGOBARRA) AS CODIGOBARRA, " & _
            " RTRIM(DESPRODUCTO) AS DESPRODUCTO, RTRIM(CODIGOORIGINAL) AS CODIGOORIGINAL " & _
            " FROM  PRODUCTOS WHERE CODPRODUCTO = " & codigo_de_busqueda & " AND CODEMPRESA = " & empcodigo & "", cnn)
        Else
            ' A literal '' is returned as CODIGOORIGINAL so that the fourth column keeps the same
            ' name in both shapes.
            da = New SqlDataAdapter("SELECT CODSUBCATEGORIA, RTRIM(NUMSUBCATEGORIA) AS NUMSUBCATEGORIA, " & _
            " RTRIM(DESSUBCATEGORIA) AS DESSUBCATEGORIA, '' AS CODIGOORIGINAL " & _
            " FROM  SUBCATEGORIAPRODUCTO WHERE CODSUBCATEGORIA = " & codigo_de_busqueda & " AND CODEMPRESA = " & empcodigo & "", cnn)
        End If
        ds = New DataSet
        da.Fill(ds)
        ser.Cerrar(cnn)
        Return ds
    End Function
    ''' <summary>
    ''' Reports whether the company has at least one PROMOCIONES row for the product. The CASE turns
    ''' the count into the text 'True' or 'False'. COUNT(*) is never NULL and is either &lt;= 0 or
    ''' &gt; 0, so exactly one branch fires and the single returned row always carries a value.
    ''' </summary>
    Public Function ExistePROMOCIONES(ByVal Codigo_Producto As String, ByVal Codigo_Empresa As Long) As Boolean
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = "select case when " & _
        "(SELECT count(*) as cantidad FROM PROMOCIONES where codempresa = " & Codigo_Empresa & " and codproducto = @codproducto" & _
        ") <= 0  then 'False' " & _
        "when (SELECT count(*) as cantidad FROM PROMOCIONES where codempresa = " & Codigo_Empresa & " and codproducto = @codproducto" & _
        ") > 0  then 'True' end as Existe "
        Try
            cmd = New SqlCommand(sql, cnn)
            ' If(..., "") binds an empty string instead of Nothing, so the parameter always has a
            ' value when the command runs.
            cmd.Parameters.AddWithValue("@codproducto", If(Codigo_Producto, ""))
            dr = cmd.ExecuteReader()
            ' If reading throws, the empty Catch absorbs the exception and execution leaves the
            ' function without a Return, which for a Boolean function yields False.
            Try
                dr.Read()
                ' The text is compared with "True" because the query returns a string, not a bit.
                If dr("Existe") = "True" Then
                    Return True
                Else
                    Return False
                End If


            Catch
            Finally
                ' Runs on either Return path, closing the reader before the connection is handed
                ' to ser.Cerrar.
                dr.Close()
                ser.Cerrar(cnn)
            End Try
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function
    ''' <summary>
    ''' Checks for a product promotion with the same validity dates, tier quantity and branch, that
    ''' is, whether this tier is already stored. The two optional references choose among four
    ''' statements. A nonzero reference adds an equality on CODPRODUCTOREF or CODSUBCATEGORIAREF;
    ''' when it is zero, that column does not constrain the match, so rows with any reference count.
    ''' Client type takes part in none of the four statements.
    ''' </summary>
    Public Function ExisteDetallePROMOCIONES(ByVal Codigo_Producto As String, ByVal fechadesde As String, ByVal fechahasta As String, ByVal Codigo_Sucursal As String, ByVal codigo_tipo_cliente As String _
                                             , ByVal cantidadPRO As String, Optional ByVal Codigo_ProductoREF As Long = Nothing, Optional ByVal Sub_CategoriaREF As Long = Nothing) As Boolean
        ser = New BD.ABD
        cnn = ser.Abrir
        ' For a Long, Nothing is 0, so passing 0 explicitly means the same as omitting the
        ' argument. Nonzero references are written into the text in quotes, so 57 becomes
        ' CODSUBCATEGORIAREF = '57', and the server compares that with the column.
        If Sub_CategoriaREF = Nothing Then
            If Codigo_ProductoREF = Nothing Then
                sql = "select case " & _
                    "when (SELECT count(*) as cantidad FROM PROMOCIONES where  CODPRODUCTO = @codproducto " & _
                    " and FECHADESDE = @fechadesde and FECHAHASTA = @fechahasta and CANTIDADPRO = CAST(@cantidadpro AS DECIMAL(38,10)) " & _
                    " AND CODSUCURSAL = @codsucursal /*and CODTIPOCLIENTE = @codtipocliente*/) <= 0  then 'False' " & _
                    "when (SELECT count(*) as cantidad FROM PROMOCIONES where  CODPRODUCTO = @codproducto " & _
                    " and FECHADESDE = @fechadesde and FECHAHASTA = @fechahasta and CANTIDADPRO = CAST(@cantidadpro AS DECIMAL(38,10)) " & _
                    " AND CODSUCURSAL = @codsucursal /*and CODTIPOCLIENTE = @codtipocliente*/) > 0  then 'True' " & _
                    "end as Existe "
            Else
                sql = "select case " & _
                    "when (SELECT count(*) as cantidad FROM PROMOCIONES where  CODPRODUCTO = @codproducto " & _
                    " and FECHADESDE = @fechadesde and FECHAHASTA = @fechahasta and CANTIDADPRO = CAST(@cantidadpro AS DECIMAL(38,10)) " & _
                    " AND CODSUCURSAL = @codsucursal AND CODPRODUCTOREF = '" & Codigo_ProductoREF & "' " & _
                    " /*and CODTIPOCLIENTE = @codtipocliente*/) <= 0  then 'False' " & _
                    "when (SELECT count(*) as cantidad FROM PROMOCIONES where  CODPRODUCTO = @codproducto " & _
                    " and FECHADESDE = @fechadesde and FECHAHASTA = @fechahasta and CANTIDADPRO = CAST(@cantidadpro AS DECIMAL(38,10)) " & _
                    " AND CODSUCURSAL = @codsucursal AND CODPRODUCTOREF = '" & Codigo_ProductoREF & "' " & _
                    " /*and CODTIPOCLIENTE = @codtipocliente*/) > 0  then 'True' " & _
                    "end as Existe "
            End If
        Else
            If Codigo_ProductoREF = Nothing Then
                sql = "select case " & _
                    "when (SELECT count(*) as cantidad FROM PROMOCIONES where  CODPRODUCTO = @codproducto " & _
                    " and FECHADESDE = @fechadesde and FECHAHASTA = @fechahasta " & _
                    " AND CODSUBCATEGORIAREF = '" & Sub_CategoriaREF & "' and CANTIDADPRO = CAST(@cantidadpro AS DECIMAL(38,10)) " & _
                    " AND CODSUCURSAL = @codsucursal /*and CODTIPOCLIENTE = @codtipocliente*/) <= 0  then 'False' " & _
                    "when (SELECT count(*) as cantidad FROM PROMOCIONES where  CODPRODUCTO = @codproducto " & _
                    " and FECHADESDE = @fechadesde and FECHAHASTA = @fechahasta " & _
                    " AND CODSUBCATEGORIAREF = '" & Sub_CategoriaREF & "' and CANTIDADPRO = CAST(@cantidadpro AS DECIMAL(38,10)) " & _
                    " AND CODSUCURSAL = @codsucursal /*and CODTIPOCLIENTE = @codtipocliente*/) > 0  then 'True' " & _
                    "end as Existe "
            Else
                sql = "select case " & _
                    "when (SELECT count(*) as cantidad FROM PROMOCIONES where  CODPRODUCTO = @codproducto " & _
                    " and FECHADESDE = @fechadesde and FECHAHASTA = @fechahasta " & _
                    " AND CODSUBCATEGORIAREF = '" & Sub_CategoriaREF & "' and CANTIDADPRO = CAST(@cantidadpro AS DECIMAL(38,10)) " & _
                    " AND CODSUCURSAL = @codsucursal AND CODPRODUCTOREF = '" & Codigo_ProductoREF & "' " & _
                    " /*and CODTIPOCLIENTE = @codtipocliente*/) <= 0  then 'False' " & _
                    "when (SELECT count(*) as cantidad FROM PROMOCIONES where  CODPRODUCTO = @codproducto " & _
                    " and FECHADESDE = @fechadesde and FECHAHASTA = @fechahasta " & _
                    " AND CODSUBCATEGORIAREF = '" & Sub_CategoriaREF & "' and CANTIDADPRO = CAST(@cantidadpro AS DECIMAL(38,10)) " & _
                    " AND CODSUCURSAL = @codsucursal AND CODPRODUCTOREF = '" & Codigo_ProductoREF & "' " & _
                    " /*and CODTIPOCLIENTE = @codtipocliente*/) > 0  then 'True' " & _
                    "end as Existe "
            End If
        End If
        Try
            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@codproducto", If(Codigo_Producto, ""))
            ' Dates are bound as strings and the server converts them for the exact equality on
            ' FECHADESDE and FECHAHASTA, so they must be in a format the server's date settings
            ' can read.
            cmd.Parameters.AddWithValue("@fechadesde", If(fechadesde, ""))
            cmd.Parameters.AddWithValue("@fechahasta", If(fechahasta, ""))
            ' The quantity is bound as text and converted on the server by CAST(... AS
            ' DECIMAL(38,10)), so it needs a point as the decimal separator: '12.5' equals a
            ' stored 12.5, while '12,5' fails the cast.
            cmd.Parameters.AddWithValue("@cantidadpro", If(cantidadPRO, ""))
            cmd.Parameters.AddWithValue("@codsucursal", If(Codigo_Sucursal, ""))
            cmd.Parameters.AddWithValue("@codtipocliente", If(codigo_tipo_cliente, ""))
            dr = cmd.ExecuteReader()
            ' Reading and cleanup follow ExistePROMOCIONES: one 'True' or 'False' row, the reader
            ' closed before ser.Cerrar, and a failure inside ending the function with the default
            ' False.
            Try
                dr.Read()
                If dr("Existe") = "True" Then
                    Return True
                Else
                    Return False
                End If


            Catch
            Finally
                dr.Close()
                ser.Cerrar(cnn)
            End Try
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function
    ''' <summary>
    ''' Same duplicate-tier check as ExisteDetallePROMOCIONES, but keyed on CODSUBCATEGORIA and also
    ''' requiring an equal CODTIPOCLIENTE. Only Codigo_ProductoREF chooses between the two
    ''' statements: zero leaves CODPRODUCTOREF unconstrained, and a nonzero value adds it as quoted
    ''' text. The quantity goes through the same server-side decimal cast, so it needs a point as
    ''' the separator.
    ''' </summary>
    Public Function ExisteDetallePROMOCIONES_subCat(ByVal Codigo_subCat As String, ByVal fechadesde As String, ByVal fechahasta As String, ByVal Codigo_Sucursal As String, ByVal codigo_tipo_cliente As String _
                                             , ByVal cantidad As String, Optional ByVal Codigo_ProductoREF As Long = Nothing, Optional ByVal Sub_CategoriaREF As Long = Nothing) As Boolean
        ser = New BD.ABD
        cnn = ser.Abrir
        If Codigo_ProductoREF = Nothing Then
            sql = "select case " & _
                "when (SELECT count(*) as cantidad FROM PROMOCIONES where  CODSUBCATEGORIA = @codsubcat " & _
                " and FECHADESDE = @fechadesde and FECHAHASTA = @fechahasta and CANTIDADPRO = CAST(@cantidad AS DECIMAL(38,10)) " & _
                "  AND CODSUCURSAL = @codsucursal and CODTIPOCLIENTE = @codtipocliente) <= 0  then 'False' " & _
                "when (SELECT count(*) as cantidad FROM PROMOCIONES where  CODSUBCATEGORIA = @codsubcat " & _
                " and FECHADESDE = @fechadesde and FECHAHASTA = @fechahasta and CANTIDADPRO = CAST(@cantidad AS DECIMAL(38,10)) " & _
                "   AND CODSUCURSAL = @codsucursal and CODTIPOCLIENTE = @codtipocliente) > 0  then 'True' " & _
                "end as Existe "
        Else
            sql = "select case " & _
                "when (SELECT count(*) as cantidad FROM PROMOCIONES where  CODSUBCATEGORIA = @codsubcat " & _
                " and FECHADESDE = @fechadesde and FECHAHASTA = @fechahasta " & _
                " AND CODSUCURSAL = @codsucursal AND CODPRODUCTOREF = '" & Codigo_ProductoREF & "' " & _
                " and CANTIDADPRO = CAST(@cantidad AS DECIMAL(38,10)) " & _
                " and CODTIPOCLIENTE = @codtipocliente) <= 0  then 'False' " & _
                "when (SELECT count(*) as cantidad FROM PROMOCIONES where  CODSUBCATEGORIA = @codsubcat " & _
                " and FECHADESDE = @fechadesde and FECHAHASTA = @fechahasta " & _
                " AND CODSUCURSAL = @codsucursal AND CODPRODUCTOREF = '" & Codigo_ProductoREF & "' " & _
                " and CANTIDADPRO = CAST(@cantidad AS DECIMAL(38,10)) " & _
                " and CODTIPOCLIENTE = @codtipocliente) > 0  then 'True' " & _
                "end as Existe "
        End If
        Try
            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@codsubcat", If(Codigo_subCat, ""))
            cmd.Parameters.AddWithValue("@fechadesde", If(fechadesde, ""))
            cmd.Parameters.AddWithValue("@fechahasta", If(fechahasta, ""))
            cmd.Parameters.AddWithValue("@cantidad", If(cantidad, ""))
            cmd.Parameters.AddWithValue("@codsucursal", If(Codigo_Sucursal, ""))
            ' A client type of Nothing is bound as '' and can only equal a stored ''. Rows whose
            ' CODTIPOCLIENTE is NULL never satisfy this equality.
            cmd.Parameters.AddWithValue("@codtipocliente", If(codigo_tipo_cliente, ""))
            dr = cmd.ExecuteReader()
            ' The single-row read and cleanup behave as in ExistePROMOCIONES.
            Try
                dr.Read()
                If dr("Existe") = "True" Then
                    Return True
                Else
                    Return False
                End If


            Catch

            Finally
                dr.Close()
                ser.Cerrar(cnn)
            End Try
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function
    ''' <summary>
    ''' Loads every saved promotion of a product (tipoPromo 0) or of a subcategory (any other value)
    ''' for the company, joined with display text from products, branches, currencies, client types
    ''' and both subcategory links. Dates come back as dd/mm/yyyy text via CONVERT style 103.
    ''' IMPORTE comes back from STR(...,18,2) as an 18-character right-aligned string with two
    ''' decimals, so 1500 becomes '1500.00' preceded by spaces.
    ''' </summary>
    Public Function CargarPROMOCIONES(ByVal codigo_de_busqueda As Long, candecimal As Long, ByVal empcodigo As Long, Optional ByVal tipoPromo As Long = 0) As DataSet
        cnn = ser.Abrir
        da = New SqlDataAdapter
        Try
            ' Both branches return identical columns and differ only in the WHERE filter, which
            ' uses CODPRODUCTO or CODSUBCATEGORIA.
            If (tipoPromo = 0) Then
                ' The INNER JOINs on SUCURSAL and MONEDA drop any promotion whose branch or
                ' currency has no matching row. The LEFT JOINs keep promotions with no product,
                ' client type or subcategory, and ISNULL turns those gaps into 0 for codes and ''
                ' for texts, so these columns never hold DBNull.
                da = New SqlDataAdapter("SELECT PR.CODPROMOCION, CONVERT(VARCHAR(10), PR.FECHADESDE, 103) AS DESDEFECHA, " & _
                    " CONVERT(VARCHAR(10), PR.FECHAHASTA, 103) AS HASTAFECHA, " & _
                    " RTRIM(M.NUMMONEDA) AS NUMMONEDA, STR(PR.IMPORTE,18,2) AS IMPORTE, " & _
                    " PR.CODMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " & _
                    " ISNULL(PR.CODPRODUCTO, 0) AS CODPRODUCTO , RTRIM(ISNULL(PO.CODIGOBARRA, '')) AS CODIGOBARRA, RTRIM(ISNULL(PO.DESPRODUCTO, '')) AS DESPRODUCTO, " & _
                    " ISNULL(PR.CODTIPOCLIENTE, 0) AS CODTIPOCLIENTE, RTRIM(ISNULL(TCL.NUMTIPOCLIENTE, '')) AS NUMTIPOCLIENTE, " & _
                    " RTRIM(ISNULL(TCL.DESTIPOCLIENTE, '')) AS DESTIPOCLIENTE, " & _
                    " ISNULL(PR.CODSUBCATEGORIA, 0) AS CODSUBCATEGORIA, RTRIM(ISNULL(SCP.NUMSUBCATEGORIA, '')) AS NUMSUBCATEGORIA, " & _
                    " RTRIM(ISNULL(SCP.DESSUBCATEGORIA, '')) AS DESSUBCATEGORIA, " & _
                    " ISNULL(PR.CODSUBCATEGORIAREF, 0) AS CODSUBCATEGORIAREF, RTRIM(ISNULL(SCPR.NUMSUBCATEGORIA, '')) AS NUMSUBCATEGORIAREF, " & _
                    " RTRIM(ISNULL(SCPR.DESSUBCATEGORIA, '')) AS DESSUBCATEGORIAREF, " & _
                    " PR.CODUSUARIO, PR.CODEMPRESA, PR.FECGRA, " & _
                    " ISNULL(CODPRODUCTOREF,0) AS  CODPRODUCTOREF, " & _
                    " ISNULL((SELECT P.CODIGOBARRA FROM PRODUCTOS P WHERE P.CODPRODUCTO = PR.CODPRODUCTOREF),'') AS  CODIGOBARRAREF, " & _
                    " ISNULL((SELECT RTRIM(P.DESPRODUCTO) FROM PRODUCTOS P WHERE P.CODPRODUCTO = PR.CODPRODUCTOREF),'') AS  DESPRODUCTOREF, " & _
                    " isnull(cantidadPro,0) as cantidadPro, isnull(cantidadBon,0) as cantidadBon, isnull(PorcentajeDescuento,0) as PorcentajeDescuento, " & _
                    " RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, PR.CODSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, ISNULL(PR.CANTIDADLIMITE,0) AS CANTIDADLIMITE " & _
                    " FROM PROMOCIONES PR " & _
                    " LEFT OUTER JOIN PRODUCTOS PO ON PR.CODPRODUCTO = PO.CODPRODUCTO " & _
                    " INNER JOIN SUCURSAL S ON S.CODSUCURSAL = PR.CODSUCURSAL " & _
                    " INNER JOIN MONEDA M ON PR.CODMONEDA = M.CODMONEDA " & _
                    " LEFT OUTER JOIN TIPOCLIENTE TCL ON TCL.CODTIPOCLIENTE = PR.CODTIPOCLIENTE " & _
                    " LEFT OUTER JOIN SUBCATEGORIAPRODUCTO SCP ON SCP.CODSUBCATEGORIA = PR.CODSUBCATEGORIA" & _
                    " LEFT OUTER JOIN SUBCATEGORIAPRODUCTO SCPR ON SCPR.CODSUBCATEGORIA = PR.CODSUBCATEGORIAREF" & _
                    " WHERE PR.CODPRODUCTO = " & codigo_de_busqueda & " AND PR.CODEMPRESA = " & empcodigo & " ", cnn)
            Else
                ' CODIGOBARRAREF and DESPRODUCTOREF come from correlated lookups of the reference
                ' product in PRODUCTOS; they fall back to '' when CODPRODUCTOREF is NULL or has no
                ' match.
                da = New SqlDataAdapter("SELECT PR.CODPROMOCION, CONVERT(VARCHAR(10), PR.FECHADESDE, 103) AS DESDEFECHA, " & _
                    " CONVERT(VARCHAR(10), PR.FECHAHASTA, 103) AS HASTAFECHA, " & _
                    " RTRIM(M.NUMMONEDA) AS NUMMONEDA, STR(PR.IMPORTE,18,2) AS IMPORTE, " & _
                    " PR.CODMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " & _
                    " ISNULL(PR.CODPRODUCTO, 0) AS CODPRODUCTO , RTRIM(ISNULL(PO.CODIGOBARRA, '')) AS CODIGOBARRA, RTRIM(ISNULL(PO.DESPRODUCTO, '')) AS DESPRODUCTO, " & _
                    " ISNULL(PR.CODTIPOCLIENTE, 0) AS CODTIPOCLIENTE, RTRIM(ISNULL(TCL.NUMTIPOCLIENTE, '')) AS NUMTIPOCLIENTE, " & _
                    " RTRIM(ISNULL(TCL.DESTIPOCLIENTE, '')) AS DESTIPOCLIENTE, " & _
                    " ISNULL(PR.CODSUBCATEGORIA, 0) AS CODSUBCATEGORIA, RTRIM(ISNULL(SCP.NUMSUBCATEGORIA, '')) AS NUMSUBCATEGORIA, " & _
                    " RTRIM(ISNULL(SCP.DESSUBCATEGORIA, '')) AS DESSUBCATEGORIA, " & _
                    " ISNULL(PR.CODSUBCATEGORIAREF, 0) AS CODSUBCATEGORIAREF, RTRIM(ISNULL(SCPR.NUMSUBCATEGORIA, '')) AS NUMSUBCATEGORIAREF, " & _
                    " RTRIM(ISNULL(SCPR.DESSUBCATEGORIA, '')) AS DESSUBCATEGORIAREF, " & _
                    " PR.CODUSUARIO, PR.CODEMPRESA, PR.FECGRA, " & _
                    " ISNULL(CODPRODUCTOREF,0) AS  CODPRODUCTOREF, " & _
                    " ISNULL((SELECT P.CODIGOBARRA FROM PRODUCTOS P WHERE P.CODPRODUCTO = PR.CODPRODUCTOREF),'') AS  CODIGOBARRAREF, " & _
                    " ISNULL((SELECT RTRIM(P.DESPRODUCTO) FROM PRODUCTOS P WHERE P.CODPRODUCTO = PR.CODPRODUCTOREF),'') AS  DESPRODUCTOREF, " & _
                    " isnull(cantidadPro,0) as cantidadPro, isnull(cantidadBon,0) as cantidadBon, isnull(PorcentajeDescuento,0) as PorcentajeDescuento, " & _
                    " RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, PR.CODSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, ISNULL(PR.CANTIDADLIMITE,0) AS CANTIDADLIMITE " & _
                    " FROM PROMOCIONES PR " & _
                    " LEFT OUTER JOIN PRODUCTOS PO ON PR.CODPRODUCTO = PO.CODPRODUCTO " & _
                    " INNER JOIN SUCURSAL S ON S.CODSUCURSAL = PR.CODSUCURSAL " & _
                    " INNER JOIN MONEDA M ON PR.CODMONEDA = M.CODMONEDA " & _
                    " LEFT OUTER JOIN TIPOCLIENTE TCL ON TCL.CODTIPOCLIENTE = PR.CODTIPOCLIENTE " & _
                    " LEFT OUTER JOIN SUBCATEGORIAPRODUCTO SCP ON SCP.CODSUBCATEGORIA = PR.CODSUBCATEGORIA" & _
                    " LEFT OUTER JOIN SUBCATEGORIAPRODUCTO SCPR ON SCPR.CODSUBCATEGORIA = PR.CODSUBCATEGORIAREF" & _
                    " WHERE /*PR.CODPRODUCTO*/ PR.CODSUBCATEGORIA = " & codigo_de_busqueda & " AND PR.CODEMPRESA = " & empcodigo & " ", cnn)
            End If

        Catch ex As Exception
            MsgBox(ex.ToString)

        End Try
        ds = New DataSet
        da.Fill(ds)
        ser.Cerrar(cnn)
        Return ds
    End Function
    ''' <summary>
    ''' Returns an open reader over the company's products whose CODIGOORIGINAL equals the given
    ''' number compared as text. Closing the reader also closes its connection.
    ''' </summary>
    Function drProductos(ByVal codigooriginal As Long, ByVal Codigo_Empresa As Long) As SqlDataReader

        ser = New BD.ABD
        cnn = ser.Abrir
        ' The numeric code is embedded in quotes, so 4711 is written as CODIGOORIGINAL = '4711',
        ' while the company is bound as a typed parameter.
        sql = "SELECT P.CODPRODUCTO FROM  PRODUCTOS P WHERE P.CODIGOORIGINAL = '" & codigooriginal & "' AND P.CODEMPRESA = @codempresa "
        Try
            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@codempresa", Codigo_Empresa)
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr

        Finally
        End Try
    End Function
    Public Function ExisteProductoEnPromocion(ByVal Codigo_Producto As String, ByVal fecha As String, ByVal CANTIDAD As String, ByVal codLista As String, ByVal Codigo_Sucursal As String, ByVal codigo_tipo_cliente As String) As SqlDataReader
        ser = New BD.ABD
        cnn = ser.Abrir

        ' Converts a quantity written with '.' for thousands and ',' for decimals into the form
        ' CAST accepts: '1.234,5' first loses its point to become '1234,5', then its comma becomes
        ' a point, giving '1234.5'. A value already written as '12.5' becomes '125', and Nothing
        ' throws here, before the query runs.
        CANTIDAD = CANTIDAD.Replace(".", "")
        CANTIDAD = CANTIDAD.Replace(",", ".")
        ' A client type above 0 matches only tiers of that client type, while 0 or below selects
        ' the tiers whose CODTIPOCLIENTE IS NULL. CDbl needs numeric text, so a value such as ''
        ' throws InvalidCastException.
        If CDbl(codigo_tipo_cliente) > 0 Then
            ' Picks the promotion tier whose CANTIDADPRO is the largest one not above the quantity
            ' sold. With tiers of 6 and 12 and a sale of 10, the 6 tier applies; with a sale of 5,
            ' no row comes back. Only the tiers of the requested client type are weighed.
            sql = "SELECT CONVERT(VARCHAR(10), PR.FECHADESDE, 103) AS DESDEFECHA, " & _
                " CONVERT(VARCHAR(10), PR.FECHAHASTA, 103) AS HASTAFECHA, " & _
                " RTRIM(M.NUMMONEDA) AS NUMMONEDA, STR(PR.IMPORTE,18,2) AS IMPORTE, " & _
                " PR.CODMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " & _
                " PR.CODPRODUCTO,RTRIM(PO.CODIGOBARRA) AS CODIGOBARRA,RTRIM(PO.DESPRODUCTO) AS DESPRODUCTO, " & _
                " PR.CODUSUARIO, PR.CODEMPRESA, PR.FECGRA, " & _
                " ISNULL(CODPRODUCTOREF,0) AS  CODPRODUCTOREF, " & _
                " ISNULL((SELECT P.CODIGOBARRA FROM PRODUCTOS P " & _
                " WHERE P.CODPRODUCTO = PR.CODPRODUCTOREF),'') AS  CODIGOBARRAREF, " & _
                " ISNULL((SELECT RTRIM(P.DESPRODUCTO) FROM PRODUCTOS P " & _
                " WHERE P.CODPRODUCTO = PR.CODPRODUCTOREF),'') AS  DESPRODUCTOREF, " & _
                " ISNULL((SELECT RTRIM(P.CODMONEDA) FROM PRODUCTOS P " & _
                " WHERE P.CODPRODUCTO = PR.CODPRODUCTOREF),'') AS CODMONEDAPRODUCTOREF, " & _
                " ISNULL((SELECT ISNULL(PS.COSTOPPSUC,0) AS COSTOPP FROM PRODUCTOSUCURSAL PS " & _
                " WHERE PR.CODPRODUCTOREF = PS.CODPRODUCTO AND PS.CODSUCURSAL = @codsucursal),0) AS COSTOPPREF, " & _
                " ISNULL((SELECT ISNULL(PS.ULTIMOCOSTOSUC,0) AS ULTIMOCOSTO FROM PRODUCTOSUCURSAL PS " & _
                " WHERE PR.CODPRODUCTOREF = PS.CODPRODUCTO AND PS.CODSUCURSAL = @codsucursal),0) AS COSTOULTIMOREF, " & _
                " ISNULL((SELECT RTRIM(I.PORCENTAJEIVA) FROM PRODUCTOS P " & _
                " INNER JOIN IVA I ON I.CODIVA = P.CODIVA " & _
                " WHERE P.CODPRODUCTO = PR.CODPRODUCTOREF),'') AS PORIVAREF, " & _
                " ISNULL((SELECT RTRIM(I.COHEFICIENTE) FROM PRODUCTOS P " & _
                " INNER JOIN IVA I ON I.CODIVA = P.CODIVA WHERE P.CODPRODUCTO = PR.CODPRODUCTOREF),'') AS COHEFIREF, " & _
                " isnull(cantidadPro,0) as cantidadPro, isnull(cantidadBon,0) as cantidadBon, " & _
                " isnull(PorcentajeDescuento,0) as PorcentajeDescuento, isnull(cantidadlimite,0) as cantidadlimite, " & _
                " /* cambiado */ " & _
                " /* ISNULL((SELECT MAX(RTRIM(PRE.PRECIOVENTA)) FROM PRECIO PRE " & _
                " WHERE PRE.CODPRODUCTO = PR.CODPRODUCTOREF " & _
                " AND PRE.CODLISTA = @codlista " & _
                " AND PRE.CODSUCURSAL = @codsucursal),'') AS PRECIOVENTA */ " & _
                " " & _
                " /* por este */ " & _
                " ISNULL(( " & _
                " SELECT  " & _
                " CASE WHEN MAX(VIGENCIAHASTA) >= @fecha THEN " & _
                "   MAX(RTRIM(PRE.PRECIOPROMOCION))  " & _
                " ELSE  " & _
                "   MAX(RTrim(PRE.PRECIOVENTA))  " & _
                " End   " & _
                " FROM PRECIO PRE " & _
                " WHERE PRE.CODPRODUCTO = PR.CODPRODUCTOREF " & _
                " AND PRE.CODLISTA = @codlista " & _
                " AND PRE.CODSUCURSAL = @codsucursal  ),'') AS PRECIOVENTA  " & _
                " FROM PROMOCIONES PR " & _
                " INNER JOIN PRODUCTOS PO ON PR.CODPRODUCTO = PO.CODPRODUCTO " & _
                " INNER JOIN MONEDA M ON PR.CODMONEDA = M.CODMONEDA " & _
                " WHERE PR.CODPRODUCTO = @codproducto AND PR.CODSUCURSAL = @codsucursal " & _
                " AND PR.CODTIPOCLIENTE = @codtipocliente  AND @fecha >= FECHADESDE AND @fecha <= FECHAHASTA " & _
                " AND PR.CANTIDADPRO = (select MAX(PRR.cantidadpro) from PROMOCIONES PRR where PRR.CODPRODUCTO = @codproducto AND PRR.CODSUCURSAL =  @codsucursal " & _
                " AND PRR.CODTIPOCLIENTE = @codtipocliente AND @fecha >= PRR.FECHADESDE AND @fecha <= PRR.FECHAHASTA " & _
                " AND PRR.CANTIDADPRO <= CAST(@cantidad AS DECIMAL(38,10)))"
        Else
            ' Same columns and tier rule as the branch above; only the client-type conditions
            ' differ.
            sql = "SELECT CONVERT(VARCHAR(10), PR.FECHADESDE, 103) AS DESDEFECHA, " & _
                " CONVERT(VARCHAR(10), PR.FECHAHASTA, 103) AS HASTAFECHA, " & _
                " RTRIM(M.NUMMONEDA) AS NUMMONEDA, STR(PR.IMPORTE,18,2) AS IMPORTE, " & _
                " PR.CODMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " & _
                " PR.CODPRODUCTO,RTRIM(PO.CODIGOBARRA) AS CODIGOBARRA,RTRIM(PO.DESPRODUCTO) AS DESPRODUCTO, " & _
                " PR.CODUSUARIO, PR.CODEMPRESA, PR.FECGRA, " & _
                " ISNULL(CODPRODUCTOREF,0) AS  CODPRODUCTOREF, " & _
                " ISNULL((SELECT P.CODIGOBARRA FROM PRODUCTOS P " & _
                " WHERE P.CODPRODUCTO = PR.CODPRODUCTOREF),'') AS  CODIGOBARRAREF, " & _
                " ISNULL((SELECT RTRIM(P.DESPRODUCTO) FROM PRODUCTOS P " & _
                " WHERE P.CODPRODUCTO = PR.CODPRODUCTOREF),'') AS  DESPRODUCTOREF, " & _
                " ISNULL((SELECT RTRIM(P.CODMONEDA) FROM PRODUCTOS P " & _
                " WHERE P.CODPRODUCTO = PR.CODPRODUCTOREF),'') AS CODMONEDAPRODUCTOREF, " & _
                " ISNULL((SELECT ISNULL(PS.COSTOPPSUC,0) AS COSTOPP FROM PRODUCTOSUCURSAL PS " & _
                " WHERE PR.CODPRODUCTOREF = PS.CODPRODUCTO AND PS.CODSUCURSAL = @codsucursal),0) AS COSTOPPREF, " & _
                " ISNULL((SELECT ISNULL(PS.ULTIMOCOSTOSUC,0) AS ULTIMOCOSTO FROM PRODUCTOSUCURSAL PS " & _
                " WHERE PR.CODPRODUCTOREF = PS.CODPRODUCTO AND PS.CODSUCURSAL = @codsucursal),0) AS COSTOULTIMOREF, " & _
                " ISNULL((SELECT RTRIM(I.PORCENTAJEIVA) FROM PRODUCTOS P " & _
                " INNER JOIN IVA I ON I.CODIVA = P.CODIVA " & _
                " WHERE P.CODPRODUCTO = PR.CODPRODUCTOREF),'') AS PORIVAREF, " & _
                " ISNULL((SELECT RTRIM(I.COHEFICIENTE) FROM PRODUCTOS P " & _
                " INNER JOIN IVA I ON I.CODIVA = P.CODIVA WHERE P.CODPRODUCTO = PR.CODPRODUCTOREF),'') AS COHEFIREF, " & _
                " isnull(cantidadPro,0) as cantidadPro, isnull(cantidadBon,0) as cantidadBon, " & _
                " isnull(PorcentajeDescuento,0) as PorcentajeDescuento, isnull(cantidadlimite,0) as cantidadlimite, " & _
                " /* cambiado */ " & _
                " /* ISNULL((SELECT MAX(RTRIM(PRE.PRECIOVENTA)) FROM PRECIO PRE " & _
                " WHERE PRE.CODPRODUCTO = PR.CODPRODUCTOREF " & _
                " AND PRE.CODLISTA = @codlista " & _
                " AND PRE.CODSUCURSAL = @codsucursal),'') AS PRECIOVENTA */ " & _
                " " & _
                " /* por este */ " & _
                " ISNULL(( " & _
                " SELECT  " & _
                " CASE WHEN MAX(VIGENCIAHASTA) >= @fecha THEN " & _
                "   MAX(RTRIM(PRE.PRECIOPROMOCION))  " & _
                " ELSE  " & _
                "   MAX(RTrim(PRE.PRECIOVENTA))  " & _
                " End   " & _
                " FROM PRECIO PRE " & _
                " WHERE PRE.CODPRODUCTO = PR.CODPRODUCTOREF " & _
                " AND PRE.CODLISTA = @codlista " & _
                " AND PRE.CODSUCURSAL = @codsucursal  ),'') AS PRECIOVENTA  " & _
                " FROM PROMOCIONES PR " & _
                " INNER JOIN PRODUCTOS PO ON PR.CODPRODUCTO = PO.CODPRODUCTO " & _
                " INNER JOIN MONEDA M ON PR.CODMONEDA = M.CODMONEDA " & _
                " WHERE PR.CODPRODUCTO = @codproducto AND PR.CODSUCURSAL = @codsucursal " & _
                " AND PR.CODTIPOCLIENTE IS NULL " & _
                " AND @fecha >= FECHADESDE AND @fecha <= FECHAHASTA " & _
                " AND PR.CANTIDADPRO = (select MAX(PRR.cantidadpro) from PROMOCIONES PRR where PRR.CODPRODUCTO = @codproducto AND PRR.CODSUCURSAL =  @codsucursal " & _
                " AND PRR.CODTIPOCLIENTE IS NULL AND @fecha >= PRR.FECHADESDE AND @fecha <= PRR.FECHAHASTA " & _
                " AND PRR.CANTIDADPRO <= CAST(@cantidad AS DECIMAL(38,10)))"
        End If
        Try
            cmd = New SqlCommand(sql, cnn)
            ' Only the product, date, list and branch fall back to '' when Nothing. CANTIDAD is
            ' already a string after the Replace calls above, and the client type has passed CDbl,
            ' so both are bound as given.
            cmd.Parameters.AddWithValue("@codproducto", If(Codigo_Producto, ""))
            cmd.Parameters.AddWithValue("@fecha", If(fecha, ""))
            cmd.Parameters.AddWithValue("@cantidad", CANTIDAD)
            cmd.Parameters.AddWithValue("@codlista", If(codLista, ""))
            cmd.Parameters.AddWithValue("@codsucursal", If(Codigo_Sucursal, ""))
            cmd.Parameters.AddWithValue("@codtipocliente", codigo_tipo_cliente)
            ' The returned reader keeps the connection open until the caller closes it. cnn and dr
            ' are fields, so a second call on the same instance replaces them while the first
            ' reader may still be in use.
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr
        Catch
            ' On any failure while building or executing the command, the connection goes to
            ' ser.Cerrar and the exception is rethrown unchanged, because no reader exists that
            ' could close it later.
            ser.Cerrar(cnn)
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Subcategory counterpart of ExisteProductoEnPromocion, with the same columns, price rule and
    ''' largest-tier-not-above-quantity selection. CANTIDAD arrives as a Decimal and is bound
    ''' directly, so CANTIDADPRO is compared without a CAST and no separator handling applies. The
    ''' product join is an outer join, so a promotion with no matching product still returns, with
    ''' NULL CODIGOBARRA and DESPRODUCTO.
    ''' </summary>
    Public Function ExisteSubCategoriaEnPromocion(ByVal Codigo_SubCat As String, ByVal fecha As String _
                                                  , ByVal CANTIDAD As Decimal, ByVal codLista As String, ByVal Codigo_Sucursal As String, ByVal codigo_tipo_cliente As String) As SqlDataReader
        ser = New BD.ABD
        cnn = ser.Abrir
        ' Only the client-type equality is used here, so rows with NULL CODTIPOCLIENTE never
        ' match, unlike the IS NULL branch of ExisteProductoEnPromocion.
        sql = "SELECT CONVERT(VARCHAR(10), PR.FECHADESDE, 103) AS DESDEFECHA, " & _
                " CONVERT(VARCHAR(10), PR.FECHAHASTA, 103) AS HASTAFECHA, " & _
                " RTRIM(M.NUMMONEDA) AS NUMMONEDA, STR(PR.IMPORTE,18,2) AS IMPORTE, " & _
                " PR.CODMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " & _
                " PR.CODPRODUCTO,RTRIM(PO.CODIGOBARRA) AS CODIGOBARRA,RTRIM(PO.DESPRODUCTO) AS DESPRODUCTO, " & _
                " PR.CODUSUARIO, PR.CODEMPRESA, PR.FECGRA, " & _
                " ISNULL(CODPRODUCTOREF,0) AS  CODPRODUCTOREF, " & _
                " ISNULL((SELECT P.CODIGOBARRA FROM PRODUCTOS P " & _
                " WHERE P.CODPRODUCTO = PR.CODPRODUCTOREF),'') AS  CODIGOBARRAREF, " & _
                " ISNULL((SELECT RTRIM(P.DESPRODUCTO) FROM PRODUCTOS P " & _
                " WHERE P.CODPRODUCTO = PR.CODPRODUCTOREF),'') AS  DESPRODUCTOREF, " & _
                " ISNULL((SELECT RTRIM(P.CODMONEDA) FROM PRODUCTOS P " & _
                " WHERE P.CODPRODUCTO = PR.CODPRODUCTOREF),'') AS CODMONEDAPRODUCTOREF, " & _
                " ISNULL((SELECT ISNULL(PS.COSTOPPSUC,0) AS COSTOPP FROM PRODUCTOSUCURSAL PS " & _
                " WHERE PR.CODPRODUCTOREF = PS.CODPRODUCTO AND PS.CODSUCURSAL = @codsucursal),0) AS COSTOPPREF, " & _
                " ISNULL((SELECT ISNULL(PS.ULTIMOCOSTOSUC,0) AS ULTIMOCOSTO FROM PRODUCTOSUCURSAL PS " & _
                " WHERE PR.CODPRODUCTOREF = PS.CODPRODUCTO AND PS.CODSUCURSAL = @codsucursal),0) AS COSTOULTIMOREF, " & _
                " ISNULL((SELECT RTRIM(I.PORCENTAJEIVA) FROM PRODUCTOS P " & _
                " INNER JOIN IVA I ON I.CODIVA = P.CODIVA " & _
                " WHERE P.CODPRODUCTO = PR.CODPRODUCTOREF),'') AS PORIVAREF, " & _
                " ISNULL((SELECT RTRIM(I.COHEFICIENTE) FROM PRODUCTOS P " & _
                " INNER JOIN IVA I ON I.CODIVA = P.CODIVA WHERE P.CODPRODUCTO = PR.CODPRODUCTOREF),'') AS COHEFIREF, " & _
                " isnull(cantidadPro,0) as cantidadPro, isnull(cantidadBon,0) as cantidadBon, " & _
                " isnull(PorcentajeDescuento,0) as PorcentajeDescuento, isnull(cantidadlimite,0) as cantidadlimite, " & _
                " /* cambiado */ " & _
                " /* ISNULL((SELECT MAX(RTRIM(PRE.PRECIOVENTA)) FROM PRECIO PRE " & _
                " WHERE PRE.CODPRODUCTO = PR.CODPRODUCTOREF " & _
                " AND PRE.CODLISTA = @codlista " & _
                " AND PRE.CODSUCURSAL = @codsucursal),'') AS PRECIOVENTA */ " & _
                " " & _
                " /* por este */ " & _
                " ISNULL(( " & _
                " SELECT  " & _
                " CASE WHEN MAX(VIGENCIAHASTA) >= @fecha THEN " & _
                "   MAX(RTRIM(PRE.PRECIOPROMOCION))  " & _
                " ELSE  " & _
                "   MAX(RTrim(PRE.PRECIOVENTA))  " & _
                " End   " & _
                " FROM PRECIO PRE " & _
                "   WHERE PRE.CODPRODUCTO = PR.CODPRODUCTOREF " & _
                "   AND PRE.CODLISTA = @codlista " & _
                "   AND PRE.CODSUCURSAL = @codsucursal  ), '') AS PRECIOVENTA  " & _
                " FROM PROMOCIONES PR " & _
                " LEFT OUTER JOIN PRODUCTOS PO ON PR.CODPRODUCTO = PO.CODPRODUCTO " & _
                " INNER JOIN MONEDA M ON PR.CODMONEDA = M.CODMONEDA " & _
                " WHERE PR.CODSUBCATEGORIA = @codsubcat AND PR.CODSUCURSAL = @codsucursal " & _
                " AND PR.CODTIPOCLIENTE = @codtipocliente  AND @fecha >= FECHADESDE AND @fecha <= FECHAHASTA " & _
                " AND PR.CANTIDADPRO = (select MAX(PRR.cantidadpro) from PROMOCIONES PRR where PRR.CODSUBCATEGORIA = @codsubcat AND PRR.CODSUCURSAL =  @codsucursal " & _
                " AND PRR.CODTIPOCLIENTE = @codtipocliente AND @fecha >= PRR.FECHADESDE AND @fecha <= PRR.FECHAHASTA " & _
                " AND PRR.CANTIDADPRO <= @cantidad)"

        Try
            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@codsubcat", If(Codigo_SubCat, ""))
            cmd.Parameters.AddWithValue("@fecha", If(fecha, ""))
            cmd.Parameters.AddWithValue("@cantidad", CANTIDAD)
            cmd.Parameters.AddWithValue("@codlista", If(codLista, ""))
            cmd.Parameters.AddWithValue("@codsucursal", If(Codigo_Sucursal, ""))
            cmd.Parameters.AddWithValue("@codtipocliente", If(codigo_tipo_cliente, ""))
            ' From here the caller owns the connection through the reader, and closing the reader
            ' closes it.
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Queries WMI for network adapters with IP enabled and returns the MacAddress of the first one
    ''' that reports a value, in the order WMI enumerates them; if none does, it returns "". The
    ''' method is Shared, so it needs neither an instance nor a database connection.
    ''' </summary>
    Private Shared Function GetMacAddress() As String
        Dim mc As String = "SELECT * FROM Win32_NetworkAdapterConfiguration where IPEnabled = true"
        Dim mo As ManagementObject

        For Each mo In New ManagementObjectSearcher(mc).Get()

            ' An adapter without a MAC reports Nothing, which CStr keeps as Nothing, so the test
            ' below skips that adapter.
            Dim tmp_mac = CStr(mo("MacAddress"))
            If (Not tmp_mac Is Nothing) Then
                Return tmp_mac
            End If

        Next
        Return ""
    End Function

End Class
