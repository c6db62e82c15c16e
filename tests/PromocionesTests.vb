Imports System.Globalization
Imports PriroDex
''' <summary>
''' One test a job of Promociones, against the database that App.config names, loaded with
''' src/schema.sql and example/sample.sql.
''' </summary>
Public Class PromocionesTests
    Private ReadOnly promociones As New Promociones()

    Private Shared Function Column(ds As DataSet, name As String) As String()
        Return ds.Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(name))).ToArray()
    End Function

    Private Shared Function Importe(value As String) As String
        Return value.PadLeft(18)
    End Function

    ''' <summary>Whether the connection of the last call is closed, once its reader is.</summary>
    Private Function ConexionCerrada() As Boolean
        Dim campo = GetType(Promociones).GetField("cnn", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Return CType(campo.GetValue(promociones), SqlClient.SqlConnection).State = ConnectionState.Closed
    End Function

    <Fact>
    Public Sub DsRecorrerCodigo_lists_a_company_products_or_subcategories()
        Assert.Equal({"1", "2", "3"}, Column(promociones.DsRecorrerCodigo(1), "CODPRODUCTO"))
        Assert.Equal({"1", "2"}, Column(promociones.DsRecorrerCodigo(1, 1), "CODSUBCATEGORIA"))
    End Sub

    <Fact>
    Public Sub DsRecorrerDescripcion_describes_a_product_or_a_subcategory()
        Dim producto = promociones.DsRecorrerDescripcion(1, 1).Tables(0).Rows(0)
        Assert.Equal({"7840001", "Yerba 1kg", "100"}, {producto("CODIGOBARRA"), producto("DESPRODUCTO"), producto("CODIGOORIGINAL")})
        Dim subcategoria = promociones.DsRecorrerDescripcion(2, 1, 1).Tables(0).Rows(0)
        Assert.Equal({"SC02", "Bebidas", ""}, {subcategoria("NUMSUBCATEGORIA"), subcategoria("DESSUBCATEGORIA"), subcategoria("CODIGOORIGINAL")})
    End Sub

    <Fact>
    Public Sub ExistePROMOCIONES_tells_whether_a_product_has_promotions()
        Assert.True(promociones.ExistePROMOCIONES("1", 1))
        Assert.False(promociones.ExistePROMOCIONES("2", 1))
    End Sub

    <Fact>
    Public Sub ExisteDetallePROMOCIONES_matches_each_reference_given()
        Dim existe = Function(productoRef As Long, subCategoriaRef As Long) promociones.ExisteDetallePROMOCIONES(
            "1", "2026-01-01", "2026-12-31", "1", "2", "6", productoRef, subCategoriaRef)
        Assert.True(existe(0, 0))
        Assert.True(existe(2, 0))
        Assert.False(existe(3, 0))
        Assert.True(existe(0, 2))
        Assert.False(existe(0, 1))
        Assert.True(existe(2, 2))
        Assert.False(existe(3, 2))
    End Sub

    <Fact>
    Public Sub ExisteDetallePROMOCIONES_subCat_matches_the_client_type()
        Assert.True(promociones.ExisteDetallePROMOCIONES_subCat("1", "2026-01-01", "2026-12-31", "1", "2", "3"))
        Assert.False(promociones.ExisteDetallePROMOCIONES_subCat("1", "2026-01-01", "2026-12-31", "1", "1", "3"))
        Assert.True(promociones.ExisteDetallePROMOCIONES_subCat("1", "2026-01-01", "2026-12-31", "1", "2", "3", 2))
        Assert.False(promociones.ExisteDetallePROMOCIONES_subCat("1", "2026-01-01", "2026-12-31", "1", "2", "3", 3))
    End Sub

    <Fact>
    Public Sub CargarPROMOCIONES_loads_a_product_or_subcategory_promotions()
        Dim producto = promociones.CargarPROMOCIONES(1, 2, 1).Tables(0)
        Assert.Equal({"1", "2", "3"}, Column(producto.DataSet, "CODPROMOCION"))
        Dim primera = producto.Rows(0)
        Assert.Equal({"01/01/2026", "31/12/2026", Importe("1500.00")}, {primera("DESDEFECHA"), primera("HASTAFECHA"), primera("IMPORTE")})
        Assert.Equal({"SC02", "Bebidas", "Agua 2l"}, {primera("NUMSUBCATEGORIAREF"), primera("DESSUBCATEGORIAREF"), primera("DESPRODUCTOREF")})
        Dim subcategoria = promociones.CargarPROMOCIONES(1, 2, 1, 1).Tables(0)
        Assert.Equal({"4"}, Column(subcategoria.DataSet, "CODPROMOCION"))
        Dim fila = subcategoria.Rows(0)
        Assert.Equal({"SC01", "SC02", "Minorista", Importe("900.00")}, {fila("NUMSUBCATEGORIA"), fila("NUMSUBCATEGORIAREF"), fila("DESTIPOCLIENTE"), fila("IMPORTE")})
    End Sub

    <Fact>
    Public Sub drProductos_reads_the_products_with_an_original_code()
        Dim dr = promociones.drProductos(100, 1)
        Dim codigos As New List(Of String)
        While dr.Read()
            codigos.Add(CStr(dr("CODPRODUCTO")))
        End While
        dr.Close()
        Assert.Equal({"1", "3"}, codigos)
        Assert.True(ConexionCerrada())
    End Sub

    ''' <summary>The rows of a reader, each as its IMPORTE, cantidadPro and PRECIOVENTA.</summary>
    Private Shared Function Filas(dr As SqlClient.SqlDataReader) As List(Of String())
        Dim lista As New List(Of String())
        While dr.Read()
            lista.Add({CStr(dr("IMPORTE")), CDec(dr("cantidadPro")).ToString("0", CultureInfo.InvariantCulture), CStr(dr("PRECIOVENTA"))})
        End While
        dr.Close()
        Return lista
    End Function

    <Fact>
    Public Sub ExisteProductoEnPromocion_picks_the_tier_of_the_quantity()
        Dim seis = Assert.Single(Filas(promociones.ExisteProductoEnPromocion("1", "2026-06-15", "10", "1", "1", "1")))
        Assert.Equal({Importe("1500.00"), "6"}, seis.Take(2))
        Assert.Equal(4500D, Decimal.Parse(seis(2), CultureInfo.InvariantCulture))
        Assert.Empty(Filas(promociones.ExisteProductoEnPromocion("1", "2026-06-15", "5", "1", "1", "1")))
        Dim doce = Assert.Single(Filas(promociones.ExisteProductoEnPromocion("1", "2026-06-15", "1.234,50", "1", "1", "1")))
        Assert.Equal({Importe("2750.50"), "12", ""}, doce)
        Dim sinTipo = Assert.Single(Filas(promociones.ExisteProductoEnPromocion("1", "2026-06-15", "10", "1", "1", "0")))
        Assert.Equal(Importe("1400.00"), sinTipo(0))
        Assert.True(ConexionCerrada())
        ' A higher tier of another client type leaves the requested type's own tier in force.
        Assert.Equal(Importe("700.00"), Assert.Single(Filas(promociones.ExisteProductoEnPromocion("3", "2026-06-15", "10", "1", "1", "2")))(0))
        Assert.Equal(Importe("1400.00"), Assert.Single(Filas(promociones.ExisteProductoEnPromocion("1", "2026-06-15", "12", "1", "1", "0")))(0))
    End Sub

    <Fact>
    Public Sub ExisteSubCategoriaEnPromocion_finds_the_promotion_of_a_client_type()
        Dim dr = promociones.ExisteSubCategoriaEnPromocion("1", "2026-06-15", 5D, "1", "1", "2")
        Assert.True(dr.Read())
        Assert.Equal({Importe("900.00"), "Agua 2l"}, {dr("IMPORTE"), dr("DESPRODUCTOREF")})
        Assert.IsType(Of DBNull)(dr("CODPRODUCTO"))
        dr.Close()
        Assert.True(ConexionCerrada())
        Assert.Empty(Filas(promociones.ExisteSubCategoriaEnPromocion("1", "2026-06-15", 5D, "1", "1", "1")))
    End Sub
End Class
