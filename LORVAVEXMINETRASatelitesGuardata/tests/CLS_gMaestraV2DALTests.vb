Imports System.IO
Imports LORVAVEX
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.Satelites.GuardataConsumoZ.Core.DataLayer
Imports Xunit
Imports FieldNames = LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.CLS_gMaestraInfo.FieldNames

''' <summary>
''' Each test gets a fresh instance (xUnit builds one per test), so every test runs against its own
''' newly seeded database file.
''' </summary>
Public Class CLS_gMaestraV2DALTests
    Private ReadOnly Db As String

    Public Sub New()
        ' A new GUID-named file in the temp folder keeps one test's rows from reaching another.
        Db = "Data Source=" & Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".db")
        SqlHelper.ExecuteNonQuery(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "schema.sql")), Db)
        ' The DAL reads these global settings, and the initials match the 'JP' that Lock assigns
        ' rows to.
        PROCNASA.GLOBAL.CONFIG.SystemConnectionString = Db
        PROCNASA.GLOBAL.gUsuario.Iniciales = "JP"
        ' The seeds cover currency, exchange-rate, series, branch and origin cases; doc 6 is
        ' February and doc 7 has origin 'Otros', and the tests expect neither in the January read.
        Doc(1, "Clientes", "A", "S1", "MXN", 20, 116, "Enero", "INGRESO", "A", "B", "A")
        Doc(2, "Proveedores", "A", "S1", "USD", 20, 10, "Enero", "Ingreso", "C")
        Doc(3, "Clientes", "B", "S1", "USD", 0, 50, "Enero", "Egreso", "D")
        Doc(4, "Recibos de Nómina", "B", "S2", "PESOS", 20, 70, "Enero", "Nomina", "E")
        Doc(5, "Proveedores", "A", "S2", "EUR", 2, 30, "Enero", "Ingreso", "F")
        Doc(6, "Clientes", "A", "S1", "MXN", 1, 5, "Febrero", "Ingreso", "G")
        Doc(7, "Otros", "A", "S1", "MXN", 1, 5, "Enero", "Ingreso", "H")
    End Sub

    ''' <summary>
    ''' Each header row gets Subtotal = Total/2, Iva = Total/10 and Folio = NUM_DOC, plus one
    ''' encabezado numbered NUM_DOC+100 that points back to it and one detail row per key. For
    ''' example, Doc 2 with Total 10 stores Subtotal 5 and Iva 1.
    ''' </summary>
    Private Sub Doc(NumDoc As Integer, Origen As String, Serie As String, Sucursal As String, Moneda As String, TipoDeCambio As Double, Total As Double, Mes As String, Tipo As String, ParamArray Claves() As String)
        SqlHelper.ExecuteNonQuery("INSERT INTO gMaestraSAT (NUM_DOC, Año, Mes, Origen, Serie, Sucursal, Moneda, TipoDeCambio, Subtotal, Iva, Total, TipoComprobante, Folio, XML, AgrupacionId) VALUES (@p0, 2024, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p0, '<cfdi/>', 1)",
                                  Db, NumDoc, Mes, Origen, Serie, Sucursal, Moneda, TipoDeCambio, Total / 2, Total / 10, Total, Tipo)
        SqlHelper.ExecuteNonQuery("INSERT INTO gComprobanteSATENC (NUM_DOC, idgmaestrasat) VALUES (@p0, @p1)", Db, NumDoc + 100, NumDoc)
        For Each Clave In Claves
            SqlHelper.ExecuteNonQuery("INSERT INTO gComprobanteSATDET (NUM_DOC, ClaveProdServ) VALUES (@p0, @p1)", Db, NumDoc + 100, Clave)
        Next
    End Sub

    ''' <summary>
    ''' Reads January 2024 without XML, using a default FieldNames when none is given, keyed by ID.
    ''' </summary>
    Private Function Read(Optional Fields As FieldNames = Nothing, Optional Origen As String = "'Clientes','Proveedores','Recibos de Nómina','Otros'") As Dictionary(Of Integer, LORVAVEX.MINETRA.Satelites.GuardataConsumoZ.Core.EntityObjects.CLS_gMaestraInfo)
        Dim Dal As New CLS_gMaestraV2DAL
        Return Dal.GetEntityObjectsbyMesAño_Generic("Enero", 2024, False, If(Fields, New FieldNames), Origen).ToDictionary(Function(x) x.ID)
    End Function

    ''' <summary>
    ''' Adds an active ('A') lock named Name and assigns Value in Table.Column to user 'JP' for
    ''' num_doc 1.
    ''' </summary>
    Private Sub Lock(Name As String, Table As String, Column As String, Value As String)
        SqlHelper.ExecuteNonQuery("INSERT INTO dbconf_bloq (cve_bloq, des_bloq, Estatus) VALUES (@p0, @p1, 'A')", Db, Table.Length, Name)
        SqlHelper.ExecuteNonQuery("INSERT INTO " & Table & " (num_doc, AsignadoAUsuario, " & Column & ") VALUES (1, 'JP', @p0)", Db, Value)
    End Sub

    <Fact>
    Public Sub Generic_ReturnsTheMonthsDocumentsInPesosWithTheirKeys()
        Dim Docs = Read()
        Assert.Equal({1, 2, 3, 4, 5}, Docs.Keys.OrderBy(Function(x) x))
        ' Doc 1 has keys A, B, A, yet the expected result is "A,B": repeats collapse and the join
        ' uses a bare comma.
        Assert.Equal("A,B", Docs(1).ClaveProdServ)
        ' The stored "INGRESO" is expected back lowercased.
        Assert.Equal("ingreso", Docs(1).TipoComprobante)
        ' With the XML flag False, XML stays Nothing.
        Assert.Null(Docs(1).XML)
        Assert.Equal(116D, Docs(1).Total)
        ' Doc 2 is USD at rate 20, so 10 becomes 200, Subtotal 5 becomes 100 and Iva 1 becomes 20,
        ' while the rate itself stays 20.
        Assert.Equal(200D, Docs(2).Total)
        Assert.Equal(100D, Docs(2).Subtotal)
        Assert.Equal(20D, Docs(2).Iva)
        Assert.Equal(20D, Docs(2).TipoDeCambio)
        ' Doc 3 is USD with rate 0 and keeps 50; doc 4 is PESOS and keeps 70 despite rate 20; doc
        ' 5 is EUR at rate 2, so 30 becomes 60.
        Assert.Equal(50D, Docs(3).Total)
        Assert.Equal(70D, Docs(4).Total)
        Assert.Equal(60D, Docs(5).Total)
        Dim WithXml = New CLS_gMaestraV2DAL().GetEntityObjectsbyMesAño_Generic("Enero", 2024, True, New FieldNames, "'Clientes'")
        Assert.Equal({1, 3}, WithXml.Select(Function(x) x.ID).OrderBy(Function(x) x))
        Assert.Equal("<cfdi/>", WithXml(0).XML)
    End Sub

    <Fact>
    Public Sub GenericOld_JoinsTheKeysWithSpacedCommas()
        Dim Docs = New CLS_gMaestraV2DAL().GetEntityObjectsbyMesAño_Generic_OLD("Enero", 2024, False, New FieldNames, "'Clientes'")
        Assert.Equal({1, 3}, Docs.Select(Function(x) x.ID).OrderBy(Function(x) x))
        ' The older method also collapses the repeated A but joins with " , ".
        Assert.Equal("A , B", Docs.First(Function(x) x.ID = 1).ClaveProdServ)
    End Sub

    <Fact>
    Public Sub GetEntityObjects_LeavesNullsAtDefaultsAndReadsOptionalColumnsOnlyWhenPresent()
        Dim Dal As New CLS_gMaestraV2DAL
        Dim Table = SqlHelper.ExecuteDatatable("SELECT *, 'K1' AS ClaveProdServ FROM gMaestraSAT WHERE NUM_DOC = 1", Db)
        ' A null Total is expected to come back as 0.
        Table.Rows(0)("Total") = DBNull.Value
        Table.Rows(0)("LugarExpedicion") = "Monterrey"
        Dim Info = Dal.GetEntityObjects(Table.Rows(0))
        Assert.Equal(1, Info.ID)
        Assert.Equal(0D, Info.Total)
        Assert.Equal("Monterrey", Info.LugarExpedicion)
        Assert.Equal("K1", Info.ClaveProdServ)
        Assert.Equal("<cfdi/>", Info.XML)
        ' Dropping optional columns must leave those fields Nothing rather than throw.
        Table.Columns.Remove("LugarExpedicion")
        Table.Columns.Remove("XML")
        Info = Dal.GetEntityObjects(Table.Rows(0))
        Assert.Null(Info.LugarExpedicion)
        Assert.Null(Info.XML)
    End Sub

    <Fact>
    Public Sub SeriesLock_LimitsClientsAndPayrollToTheUsersSeries()
        Lock("aud_userserie", "Aud_UserSerie", "Serie", "A")
        ' Series A for 'JP' drops doc 3 (Clientes, B) and doc 4 (Nómina, B), while Proveedores
        ' docs 2 and 5 stay.
        Assert.Equal({1, 2, 5}, Read().Keys.OrderBy(Function(x) x))
        ' Setting the lock inactive ('I') restores all five documents.
        SqlHelper.ExecuteNonQuery("UPDATE dbconf_bloq SET Estatus = 'I'", Db)
        Assert.Equal(5, Read().Count)
    End Sub

    <Fact>
    Public Sub BranchLock_LimitsSuppliersToTheUsersBranchesExceptWithFolioSAT()
        Lock("aud_usersucursal", "Aud_UserSucursal", "Sucursal", "S1")
        ' Branch S1 drops only doc 5, a Proveedores row in S2; doc 4 in S2 stays.
        Assert.Equal({1, 2, 3, 4}, Read().Keys.OrderBy(Function(x) x))
        SqlHelper.ExecuteNonQuery("ALTER TABLE gMaestraSAT ADD FolioSAT NVARCHAR(100)", Db)
        ' With Folio mapped to the new FolioSAT column, the branch lock no longer removes doc 5.
        Assert.Equal(5, Read(New FieldNames With {.Folio = "FolioSAT"}).Count)
    End Sub

    <Fact>
    Public Sub Generic_GivesAnEmptyListForABookWithNoHeaderTable()
        Dim Docs = New CLS_gMaestraV2DAL().GetEntityObjectsbyMesAño_Generic("Enero", 2024, False, New FieldNames, BookName:="gOtro")
        Assert.Empty(Docs)
    End Sub

    <Fact>
    Public Sub Generic_ThrowsWhenOrigenIsNotAListOfQuotedValues()
        Assert.Throws(Of Exception)(Function() Read(Origen:="Clientes"))
        ' A bare name and an unbalanced quote must both raise an exception.
        Assert.Throws(Of Exception)(Function() Read(Origen:="'Clientes"))
    End Sub
End Class
