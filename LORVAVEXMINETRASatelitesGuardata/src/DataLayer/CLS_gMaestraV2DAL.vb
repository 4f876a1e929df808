' Loads one month's master-book comprobante rows into CLS_gMaestraInfo objects. Each query method
' first normalizes the origin list with FormatOrigenList and resolves table names through
' CLS_MAESTRA. It then checks the user's serie and sucursal locks and sends a single T-SQL batch.
' That batch stages the master rows, links them to comprobante headers and details, and
' concatenates each row's ClaveProdServ values. GetEntityObjects maps the returned DataTable row
' by row, reading columns through the FieldName property, so a query method stores its FieldNames
' argument there before mapping. HeaderTableName is rewritten by each call that gets past the
' origin check, and FieldName by each call that returns rows.
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess


Imports LORVAVEX.MINETRA.Satelites.Guardata.Core
Imports LORVAVEX.MINETRA.Satelites.GuardataConsumoZ.Core.EntityObjects

Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer

Namespace DataLayer
''' <summary>
''' Opens no connection of its own. Each call creates its own CLS_MAESTRA and passes a connection
''' string to SqlHelper on every execution.
''' </summary>
Public Class CLS_gMaestraV2DAL
    ''' <summary>
    ''' Master header table name resolved from BookName by the most recent query call. The generated
    ''' FROM clause reads it, so it is assigned before any SQL is built. An empty value means the
    ''' book did not resolve, and the call ends with an empty list.
    ''' </summary>
    Private HeaderTableName As String = String.Empty

    ''' <summary>
    ''' Starts as a fresh FieldNames instance. Until a query method returns rows and replaces it,
    ''' any direct call to GetEntityObjects reads columns under these default names.
    ''' </summary>
    Private m_fieldName As New Guardata.Core.EntityObjects.CLS_gMaestraInfo.FieldNames

    ''' <summary>
    ''' Used for the main data batch and handed to CLS_MAESTRA for table-name lookups. The two lock
    ''' checks run on the global system connection instead.
    ''' </summary>
    Private m_ConnectionString As String
    Public Property ConnectionString() As String
        Get
            Return m_ConnectionString
        End Get
        Set(ByVal value As String)
            m_ConnectionString = value
        End Set
    End Property

    ''' <summary>
    ''' Setting this changes which column names GetEntityObjects reads from a row. The query methods
    ''' overwrite it only when their batch returns at least one row.
    ''' </summary>
    Public Property FieldName() As Guardata.Core.EntityObjects.CLS_gMaestraInfo.FieldNames
        Get
            Return m_fieldName
        End Get
        Set(ByVal value As Guardata.Core.EntityObjects.CLS_gMaestraInfo.FieldNames)
            m_fieldName = value
        End Set
    End Property

    ''' <summary>
    ''' Copies the global system connection string only when it has non-whitespace content.
    ''' Otherwise ConnectionString stays Nothing until a caller assigns it.
    ''' </summary>
    Public Sub New()
        If Not String.IsNullOrWhiteSpace(PROCNASA.GLOBAL.CONFIG.SystemConnectionString) Then
            Me.ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString
        End If
    End Sub

    ''' <summary>
    ''' Returns the master rows whose year equals Anio, month text equals Mes and origin is in
    ''' Origen, narrowed by the user's serie and sucursal locks. Only rows that have linked
    ''' comprobante detail lines are kept. Origen must be a list of single-quoted literals. BookName
    ''' picks the master table and whether the SAT comprobante tables are joined. IncludeXML adds
    ''' the XML column. Any failure reaches the caller as a plain Exception carrying the original
    ''' message.
    ''' </summary>
    Public Function GetEntityObjectsbyMesAño_Generic(ByVal Mes As String, ByVal Anio As Integer, ByVal IncludeXML As Boolean, ByVal FieldName As Guardata.Core.EntityObjects.CLS_gMaestraInfo.FieldNames, Optional ByVal Origen As String = "'Clientes','Proveedores','Recibos de Nómina'", Optional ByVal BookName As String = "gMaestraSAT") As List(Of EntityObjects.CLS_gMaestraInfo)
        Try
            ' Rebuilds each literal in canonical quoted form so it can sit inside IN (...). For
            ' example, " 'Clientes' , 'Proveedores' " becomes 'Clientes','Proveedores'. Malformed
            ' input throws ArgumentException, which the Catch below rewraps.
            Origen = FormatOrigenList(Origen)
            ' An Origen that is Nothing, blank or only separators normalizes to an empty string,
            ' so no SQL is run at all.
            If String.IsNullOrEmpty(Origen) Then Return New List(Of CLS_gMaestraInfo)

            ' A new CLS_MAESTRA per call, sharing this instance's connection string. It is used
            ' here only to turn book names into table names.
            Dim oBookDal As New CLS_MAESTRA
            oBookDal.ConnectionString = Me.m_ConnectionString

            With oBookDal
                ' Stored on the instance before the emptiness check below, so even a call that
                ' returns early leaves HeaderTableName set for this book.
                Me.HeaderTableName = .GetHeaderTableName(BookName)
                'Obtenemos el nombre de la tabla comprobante Maestra
                Dim tablaENCGmaestra As String = String.Empty
                Dim tablaDETGmaestra As String = String.Empty
                ' BookName is lowered before comparing, so 'GMAESTRASAT' and 'gMaestraSat' both
                ' select the SAT comprobante tables. Every other name falls to gComprobanteENC.
                If BookName.ToLower().Equals("gmaestrasat") Then
                    tablaENCGmaestra = .GetHeaderTableName("gComprobanteSATENC")
                    tablaDETGmaestra = .GetDetailTableName("gComprobanteSATENC")
                Else
                    tablaENCGmaestra = .GetHeaderTableName("gComprobanteENC")
                    tablaDETGmaestra = .GetDetailTableName("gComprobanteENC")
                End If

                ' An unresolved master table skips all SQL and ends at the empty-list return after
                ' the With block.
                If Not String.IsNullOrEmpty(Me.HeaderTableName) Then

                    Dim whereOrigen, whereSucursal As String

                    ' Builds two origin branches that are OR-ed together later. Customers and
                    ' payroll receipts are subject to the serie lock, and suppliers to the
                    ' sucursal lock. The final filter requires one branch to match, so an Origen
                    ' value other than these three is accepted by IN but never returns rows.
                    whereOrigen = String.Format("Maestra.{0} IN ('Clientes','Recibos de Nómina')", FieldName.Origen)
                    whereSucursal = String.Format("Maestra.{0} = 'Proveedores'", FieldName.Origen)

                    Dim Sql As String
                    Dim result As Integer
                    'Validamos si esta activado el BLOQUEO por SERIE_USUARIO 
                    Sql = $"if exists(select cve_bloq from dbconf_bloq where des_bloq = 'aud_userserie' and Estatus = 'A') and exists(select num_doc from Aud_UserSerie where AsignadoAUsuario = '{Replace(PROCNASA.GLOBAL.gUsuario.Iniciales, "'", "''")}' and num_doc > 0) select 1; else select 0;"
                    ' The batch yields 1 only when the 'aud_userserie' lock row is active (Estatus
                    ' 'A') and the current user's initials own at least one Aud_UserSerie row with
                    ' num_doc above zero. The initials have apostrophes doubled so they stay
                    ' inside the literal. This check runs on the global system connection, not on
                    ' ConnectionString.
                    result = SqlHelper.ExecuteScalar(Sql, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

                    'Si el usuario además del BLOQUEO cuenta con series LE AGREGAMOS EL WHERE, CASO CONTRARIO NO 
                    If result > 0 Then
                        ' Restricts the customer/payroll branch to rows whose Serie is assigned to
                        ' the user. With the lock off, or with no assigned series, that branch
                        ' stays unrestricted.
                        whereOrigen = whereOrigen + String.Format(" and Maestra.{0} in (select UserSerie.Serie from Aud_UserSerie UserSerie where UserSerie.AsignadoAusuario = '{1}' and UserSerie.num_doc > 0)", FieldName.Serie, Replace(PROCNASA.GLOBAL.gUsuario.Iniciales, "'", "''"))
                    End If

                    ' The sucursal lock is consulted only when the Folio column is not named
                    ' FolioSAT (case is ignored). Otherwise the supplier branch gets no sucursal
                    ' filter.
                    If Not (String.Compare(FieldName.Folio, "FolioSAT", True) = 0) Then
                        Sql = $"if exists(select cve_bloq from dbconf_bloq where des_bloq = 'aud_usersucursal' and Estatus = 'A') and exists(select num_doc from Aud_UserSucursal where AsignadoAUsuario = '{Replace(PROCNASA.GLOBAL.gUsuario.Iniciales, "'", "''")}' and num_doc > 0) select 1; else select 0;"
                        ' Runs the same 1/0 test as the serie lock, but against 'aud_usersucursal'
                        ' and Aud_UserSucursal. The result variable from the serie check is
                        ' overwritten here.
                        result = SqlHelper.ExecuteScalar(Sql, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                        'Si el usuario además del BLOQUEO cuenta con sucursales LE AGREGAMOS EL WHERE, CASO CONTRARIO NO 
                        If result > 0 Then
                            ' Suppliers must then carry a Sucursal assigned to the user. Customer
                            ' and payroll rows are unaffected by this lock. This subquery reads
                            ' Aud_UserSucursal through ConnectionString when the batch runs, while
                            ' the check above read it through the system connection.
                            whereSucursal = whereSucursal + String.Format(" and Maestra.{0} in (select UserSucursal.Sucursal from Aud_UserSucursal UserSucursal where UserSucursal.AsignadoAusuario = '{1}' and UserSucursal.num_doc > 0)", FieldName.Sucursal, Replace(PROCNASA.GLOBAL.gUsuario.Iniciales, "'", "''"))
                        End If
                    End If

                    ' If FieldName.Origen is "Origen" and both locks are off, this yields " AND
                    ' ((Maestra.Origen = 'Proveedores') or (Maestra.Origen IN ('Clientes','Recibos
                    ' de Nómina')))". The leading AND lets it be appended directly after the other
                    ' WHERE conditions.
                    Dim Where As String = String.Format(" AND (({0}) or ({1}))", whereSucursal, whereOrigen)

                    ' The whole request is one T-SQL batch sent in a single call. It stages master
                    ' rows in @tmp, maps them to comprobante headers in @tmp2, collects detail
                    ' keys in @tmp3, concatenates them into #TMP4, and finally selects the joined
                    ' result.
                    Dim strSQLString As New Text.StringBuilder
                    With strSQLString
                        'Declaramos la tabla temporal donde se almacenaran los resultados
                        .Append(
                                "
                                DECLARE @tmp AS TABLE (
	                            [NUM_DOC] [numeric](9, 0) PRIMARY KEY,")
                        ' @tmp columns are named after FieldName, so the final SELECT can list
                        ' them under the same names GetEntityObjects later reads. NUM_DOC is the
                        ' primary key, and each staged master row needs a distinct key.
                        .AppendFormat("[{0}] [nvarchar](255) NULL, ", FieldName.TipoComprobante)
                        .AppendFormat("[{0}] [nvarchar](100) NULL,", FieldName.Folio)
                        .AppendFormat("[{0}] [nvarchar](100) NULL,", FieldName.Origen)
                        .AppendFormat("[{0}] [nvarchar](500) NULL,", FieldName.RazonSocialEmisor)
                        .AppendFormat("[{0}] [nvarchar](500) NULL,", FieldName.RazonSocialReceptor)
                        .AppendFormat("[{0}] [nvarchar](300) NULL,", FieldName.RFCEmisor)
                        .AppendFormat("[{0}] [nvarchar](300) NULL,", FieldName.RFCReceptor)

                        .AppendFormat("[{0}] [nvarchar](100) NULL,", FieldName.Serie)
                        .AppendFormat("[{0}] [nvarchar](300) NULL,", FieldName.uuid)
                        ' XML is always declared, but it is filled only when IncludeXML is set.
                        ' Otherwise it stays NULL and is left out of the final SELECT.
                        .AppendFormat("[{0}] [nvarchar](max) NULL,", FieldName.XML)

                        .AppendFormat("[{0}] [nvarchar](255) NULL,", FieldName.Mes)
                        .AppendFormat("[{0}] [nvarchar](500) NULL,", FieldName.Moneda)
                        .AppendFormat("[{0}] [nvarchar](4000) NULL,", FieldName.Informacion)
                        .AppendFormat("[{0}] [nvarchar](300) NULL,", FieldName.ClaveNomina)
                        .AppendFormat("[{0}] [nvarchar](300) NULL,", FieldName.TipoNomina)
                        .AppendFormat("[{0}] [nvarchar](300) NULL,", FieldName.PeriodicidadPago)
                        .AppendFormat("[{0}] [nvarchar](4000) NULL,", FieldName.AcuseCancelado)
                        .AppendFormat("[{0}] [nvarchar](100) NULL,", FieldName.VersionCFDI)
                        .AppendFormat("[{0}] [nvarchar](500) NULL,", FieldName.FormaDePago)
                        .AppendFormat("[{0}] [nvarchar](500) NULL,", FieldName.MetodoDePago)

                        .AppendFormat("[{0}] [nvarchar](50) NULL,", FieldName.EstatusSAT)
                        .AppendFormat("[{0}] [nvarchar](50) NULL,", FieldName.FechaIniSAT)
                        .AppendFormat("[{0}] [nvarchar](500) NULL,", FieldName.LugarExpedicion)

                        .AppendFormat("[{0}] [datetime] NULL,", FieldName.FechaTimbrado)
                        .AppendFormat("[{0}] [datetime] NULL,", FieldName.FechaPago)
                        .AppendFormat("[{0}] [datetime] NULL,", FieldName.FechaGeneracionPoliza)
                        .AppendFormat("[{0}] [datetime] NULL,", FieldName.FechaFacturacion)
                        .AppendFormat("[{0}] [datetime] NULL,", FieldName.FechaCancelacion)
                        .AppendFormat("[{0}] [datetime] NULL,", FieldName.FechaCambioEstatus)
                        .AppendFormat("[{0}] [bit] NULL,", FieldName.PolizaGenerada)
                        ' float columns come back to .NET as Double. GetEntityObjects then assigns
                        ' them to the entity's property types through implicit conversion.
                        .AppendFormat("[{0}] [float] NULL,", FieldName.AgrupacionId)
                        .AppendFormat("[{0}] [float] NULL,", FieldName.IdPDF)
                        .AppendFormat("[{0}] [float] NULL,", FieldName.Iva)
                        .AppendFormat("[{0}] [float] NULL,", FieldName.Subtotal)
                        .AppendFormat("[{0}] [float] NULL,", FieldName.Total)
                        .AppendFormat("[{0}] [float] NULL,", FieldName.Año)
                        .AppendFormat("[{0}] [float] NULL,", FieldName.Cancelado)
                        .AppendFormat("[{0}] [float] NULL,", FieldName.TipoDeCambio)
                        .AppendFormat("[{0}] [float] NULL,", FieldName.IsValid)
                        .AppendFormat("[{0}] [float] NULL,", FieldName.CanceladoContabilizado)
                        .AppendFormat("[{0}] [float] NULL,", FieldName.Descuento)
                        .AppendFormat("[{0}] [float] NULL,", FieldName.ISHPorcentaje)
                        .AppendFormat("[{0}] [float] NULL,", FieldName.ISHImporte)
                        ' The last column has no trailing comma because the closing parenthesis is
                        ' appended next.
                        .AppendFormat("[{0}] [float] NULL", FieldName.MontoPago)
                        ' @tmp2 links each comprobante header NUM_DOC (id, primary key) to the
                        ' master row it refers to. @tmp3 holds the distinct product/service keys
                        ' gathered per master row.
                        .Append("
                            )

                            DECLARE @tmp2 TABLE(
	                            id INT PRIMARY KEY,
	                            idgMaestra INT
                            )

                            DECLARE @tmp3 TABLE(
	                            idgMaestra INT ,
	                            claveprodserv VARCHAR(50)
                            )
                        ")

                        ' The INSERT column list and the SELECT list below are matched by
                        ' position, not by name. Num_doc receives FieldName.ID, and every
                        ' following column must appear in the same order in both lists.
                        .Append(
                            "
                            INSERT INTO @tmp(
	                            Num_doc, ")

                        .AppendFormat("{0}, ", FieldName.AgrupacionId)
                        .AppendFormat("{0}, ", FieldName.Año)
                        .AppendFormat("{0}, ", FieldName.Cancelado)
                        .AppendFormat("{0}, ", FieldName.CanceladoContabilizado)
                        .AppendFormat("{0}, ", FieldName.ClaveNomina)
                        .AppendFormat("{0}, ", FieldName.FechaFacturacion)
                        .AppendFormat("{0}, ", FieldName.FechaGeneracionPoliza)
                        .AppendFormat("{0}, ", FieldName.FechaPago)
                        .AppendFormat("{0}, ", FieldName.FechaTimbrado)
                        .AppendFormat("{0}, ", FieldName.Folio)
                        .AppendFormat("{0}, ", FieldName.IdPDF)
                        .AppendFormat("{0}, ", FieldName.Informacion)
                        .AppendFormat("{0}, ", FieldName.IsValid)
                        .AppendFormat("{0}, ", FieldName.Iva)
                        .AppendFormat("{0}, ", FieldName.Mes)
                        .AppendFormat("{0}, ", FieldName.Moneda)
                        .AppendFormat("{0}, ", FieldName.Origen)
                        .AppendFormat("{0}, ", FieldName.PeriodicidadPago)
                        .AppendFormat("{0}, ", FieldName.PolizaGenerada)
                        .AppendFormat("{0}, ", FieldName.RazonSocialEmisor)
                        .AppendFormat("{0}, ", FieldName.RazonSocialReceptor)
                        .AppendFormat("{0}, ", FieldName.RFCEmisor)
                        .AppendFormat("{0}, ", FieldName.RFCReceptor)
                        .AppendFormat("{0}, ", FieldName.Serie)
                        .AppendFormat("{0}, ", FieldName.Subtotal)
                        .AppendFormat("{0}, ", FieldName.TipoComprobante)
                        .AppendFormat("{0}, ", FieldName.TipoDeCambio)
                        .AppendFormat("{0}, ", FieldName.TipoNomina)
                        .AppendFormat("{0}, ", FieldName.Total)
                        .AppendFormat("{0}, ", FieldName.uuid)
                        .AppendFormat("{0}, ", FieldName.AcuseCancelado)

                        .AppendFormat("{0}, ", FieldName.Descuento)
                        .AppendFormat("{0}, ", FieldName.ISHPorcentaje)
                        .AppendFormat("{0}, ", FieldName.ISHImporte)

                        .AppendFormat("{0}, ", FieldName.VersionCFDI)
                        .AppendFormat("{0}, ", FieldName.FormaDePago)
                        .AppendFormat("{0}, ", FieldName.MetodoDePago)
                        .AppendFormat("{0} ", FieldName.MontoPago)

                        ' XML is added to the column list here and to the SELECT below, or to
                        ' neither. Adding it to only one would make the counts differ and the
                        ' batch would fail.
                        If IncludeXML Then
                            .AppendLine($",{FieldName.XML} ")
                        End If
                        .AppendLine(")")
                        ' The SELECT reads the master table under the alias Maestra, which the
                        ' lock branches in Where refer to.
                        .AppendLine($"SELECT ")

                        .AppendFormat("{0}, ", FieldName.ID)
                        .AppendFormat("{0}, ", FieldName.AgrupacionId)
                        .AppendFormat("{0}, ", FieldName.Año)
                        .AppendFormat("{0}, ", FieldName.Cancelado)
                        .AppendFormat("{0}, ", FieldName.CanceladoContabilizado)
                        .AppendFormat("{0}, ", FieldName.ClaveNomina)
                        .AppendFormat("{0}, ", FieldName.FechaFacturacion)
                        .AppendFormat("{0}, ", FieldName.FechaGeneracionPoliza)
                        .AppendFormat("{0}, ", FieldName.FechaPago)
                        .AppendFormat("{0}, ", FieldName.FechaTimbrado)
                        .AppendFormat("{0}, ", FieldName.Folio)
                        .AppendFormat("{0}, ", FieldName.IdPDF)
                        .AppendFormat("{0}, ", FieldName.Informacion)
                        .AppendFormat("{0}, ", FieldName.IsValid)
                        'Obtenemos el iva en pesos
                        .AppendLine(String.Format("case when isnull({2},0)>0 And ({1} Not in ('MXN')) and ({1} not in ('PESOS')) then {0}*{2} else {0} end as {0}, ", FieldName.Iva, FieldName.Moneda, FieldName.TipoDeCambio))

                        .AppendFormat("{0}, ", FieldName.Mes)
                        .AppendFormat("{0}, ", FieldName.Moneda)
                        .AppendFormat("{0}, ", FieldName.Origen)
                        .AppendFormat("{0}, ", FieldName.PeriodicidadPago)
                        .AppendFormat("{0}, ", FieldName.PolizaGenerada)
                        .AppendFormat("{0}, ", FieldName.RazonSocialEmisor)
                        .AppendFormat("{0}, ", FieldName.RazonSocialReceptor)
                        .AppendFormat("{0}, ", FieldName.RFCEmisor)
                        .AppendFormat("{0}, ", FieldName.RFCReceptor)
                        .AppendFormat("{0}, ", FieldName.Serie)
                        ' Iva, Subtotal and Total are converted to pesos inside the SELECT. The
                        ' amount is multiplied by TipoDeCambio when the rate is above zero and
                        ' Moneda is neither 'MXN' nor 'PESOS'. Example: Total 100 in 'USD' at rate
                        ' 17.5 is stored as 1750. With 'MXN', or a NULL or zero rate, it stays
                        ' 100. A NULL Moneda makes the NOT IN test unknown, so the amount also
                        ' stays as it is.
                        .AppendLine(String.Format("case when isnull({2},0)>0 And ({1} Not in ('MXN')) and ({1} not in ('PESOS')) then {0}*{2} else {0} end as {0}, ", FieldName.Subtotal, FieldName.Moneda, FieldName.TipoDeCambio))

                        .AppendFormat("{0}, ", FieldName.TipoComprobante)
                        .AppendFormat("{0}, ", FieldName.TipoDeCambio)
                        .AppendFormat("{0}, ", FieldName.TipoNomina)
                        'SE OPTA QUE SEA DIRECTA EN CASO DE QUE NO TRAIGA EL TIPO DE CAMBIO
                        .AppendLine(String.Format("case when isnull({2},0)>0 And ({1} Not in ('MXN')) and ({1} not in ('PESOS')) then {0}*{2} else {0} end as {0}, ", FieldName.Total, FieldName.Moneda, FieldName.TipoDeCambio))
                        .AppendFormat("{0}, ", FieldName.uuid)
                        .AppendFormat("{0}, ", FieldName.AcuseCancelado)
                        ' Descuento, ISHPorcentaje, ISHImporte and MontoPago are copied without
                        ' the exchange-rate conversion applied to Iva, Subtotal and Total.
                        .AppendFormat("{0}, ", FieldName.Descuento)
                        .AppendFormat("{0}, ", FieldName.ISHPorcentaje)
                        .AppendFormat("{0}, ", FieldName.ISHImporte)

                        .AppendFormat("{0}, ", FieldName.VersionCFDI)
                        .AppendFormat("{0}, ", FieldName.FormaDePago)
                        .AppendFormat("{0}, ", FieldName.MetodoDePago)
                        .AppendFormat("{0} ", FieldName.MontoPago)

                        If IncludeXML Then
                            .AppendLine($",{FieldName.XML} ")
                        End If

                        ' Filters on NUM_DOC above zero, the year compared with Anio written as a
                        ' quoted literal, and the month text with its apostrophes doubled. It also
                        ' requires an origin within the normalized list, followed by the two lock
                        ' branches. Duplicate IDs among the matched rows would violate @tmp's
                        ' primary key and fail the INSERT.
                        .AppendLine($"FROM {Me.HeaderTableName} Maestra WHERE (NUM_DOC > 0) AND ({FieldName.Año} = '{Anio}') AND ({FieldName.Mes} = '{Replace(Mes, "'", "''")}') AND ({FieldName.Origen} IN ({Origen})){Where}")
                        ' Links staged master rows to comprobante headers. The header's
                        ' back-reference column is idgmaestrasat for the SAT book and idgmaestra
                        ' otherwise, chosen with the same lowered BookName test as the table
                        ' names. Because id is the key, each header maps to one master row, while
                        ' a master row may gain several headers.
                        .Append(
                                $"INSERT INTO @tmp2
                                    (
	                                    id,
	                                    idgMaestra
                                    )
                                    SELECT DISTINCT 
	                                    Enc.NUM_DOC,
	                                    T.NUM_DOC
                                    FROM
	                                    @tmp T
                                    INNER JOIN
	                                    {tablaENCGmaestra} Enc
                                    ON
	                                    T.NUM_DOC = Enc.{IIf(BookName.ToLower().Equals("gmaestrasat"), "idgmaestrasat", "idgmaestra")}
                                    ")

                        ' Collects, per master row, the distinct product/service keys of every
                        ' detail line under its linked headers. NULL keys become empty strings, so
                        ' a detail line without a key still counts and keeps the master row in the
                        ' result.
                        .Append(
                                $"
                                INSERT INTO @tmp3
                                (
	                                idgMaestra,
	                                claveprodserv
                                )
                                SELECT DISTINCT 
	                                idgMaestra,
	                                COALESCE(ClaveProdServ,'')
                                FROM
	                                @tmp2 T
                                INNER JOIN
	                                {tablaDETGmaestra} Det 
                                ON
	                                T.id = Det.NUM_DOC
                                GROUP BY idgMaestra, ClaveProdServ
                              ")

                        ' Builds one comma-joined key string per master row. The FOR XML PATH('')
                        ' subquery yields ',A,B' and STUFF removes the first character, giving
                        ' 'A,B'. SELECT INTO creates #TMP4 in the session, which is why the batch
                        ' drops it at the end.
                        .Append(
                            "
                                SELECT 
	                            t1.idgMaestra,
	                            STUFF((SELECT ',' + ClaveProdServ FROM @tmp3 t2 WHERE T2.idgMaestra = T1.idgMaestra FOR XML PATH('')), 1, 1, '') AS ClaveProdServ
	                            INTO #TMP4
                                FROM
	                                @tmp3 t1
                                GROUP BY 
                                t1.idgMaestra
                            ")
                        ' The final result returns @tmp's columns under the names GetEntityObjects
                        ' reads. TipoComprobante is lowered, and the concatenated key list from
                        ' #TMP4 is added.
                        .Append(
                            "
                                    SELECT 
	                                Num_doc, ")

                        .AppendFormat("{0}, ", FieldName.AgrupacionId)
                        .AppendFormat("{0}, ", FieldName.Año)
                        .AppendFormat("{0}, ", FieldName.Cancelado)
                        .AppendFormat("{0}, ", FieldName.CanceladoContabilizado)
                        .AppendFormat("{0}, ", FieldName.ClaveNomina)
                        .AppendFormat("{0}, ", FieldName.FechaFacturacion)
                        .AppendFormat("{0}, ", FieldName.FechaGeneracionPoliza)
                        .AppendFormat("{0}, ", FieldName.FechaPago)
                        .AppendFormat("{0}, ", FieldName.FechaTimbrado)
                        .AppendFormat("{0}, ", FieldName.Folio)
                        .AppendFormat("{0}, ", FieldName.IdPDF)
                        .AppendFormat("{0}, ", FieldName.Informacion)
                        .AppendFormat("{0}, ", FieldName.IsValid)
                        .AppendFormat("{0}, ", FieldName.Iva)
                        .AppendFormat("{0}, ", FieldName.Mes)
                        .AppendFormat("{0}, ", FieldName.Moneda)
                        .AppendFormat("{0}, ", FieldName.Origen)
                        .AppendFormat("{0}, ", FieldName.PeriodicidadPago)
                        .AppendFormat("{0}, ", FieldName.PolizaGenerada)
                        .AppendFormat("{0}, ", FieldName.RazonSocialEmisor)
                        .AppendFormat("{0}, ", FieldName.RazonSocialReceptor)
                        .AppendFormat("{0}, ", FieldName.RFCEmisor)
                        .AppendFormat("{0}, ", FieldName.RFCReceptor)
                        .AppendFormat("{0}, ", FieldName.Serie)
                        .AppendFormat("{0}, ", FieldName.Subtotal)
                        .AppendFormat("LOWER({0}) AS {0}, ", FieldName.TipoComprobante)
                        .AppendFormat("{0}, ", FieldName.TipoDeCambio)
                        .AppendFormat("{0}, ", FieldName.TipoNomina)
                        .AppendFormat("{0}, ", FieldName.Total)
                        .AppendFormat("{0}, ", FieldName.uuid)
                        .AppendFormat("{0}, ", FieldName.AcuseCancelado)
                        .AppendFormat("{0}, ", FieldName.Descuento)
                        .AppendFormat("{0}, ", FieldName.ISHPorcentaje)
                        .AppendFormat("{0}, ", FieldName.ISHImporte)

                        .AppendFormat("{0}, ", FieldName.VersionCFDI)
                        .AppendFormat("{0}, ", FieldName.FormaDePago)
                        .AppendFormat("{0}, ", FieldName.MetodoDePago)
                        .AppendFormat("{0}, ", FieldName.MontoPago)
                        ' T3.ClaveProdServ is picked up by GetEntityObjects under the literal name
                        ' 'ClaveProdServ', not through FieldName.
                        .Append("T3.ClaveProdServ ")


                        If IncludeXML Then
                            .AppendLine($",{FieldName.XML} ")
                        End If

                        ' The INNER JOIN keeps only master rows present in #TMP4, meaning rows
                        ' with a linked header that has at least one detail line. Rows that pass
                        ' every filter but lack either link are not returned. Dropping #TMP4 frees
                        ' the name for a later run on the same connection.
                        .Append(
                            "
                                 FROM 
	                                @tmp  T1
                                INNER JOIN
	                                #tmp4 T3
                                ON
	                                T1.NUM_DOC = T3.idgMaestra


                                DROP TABLE #TMP4 "
                        )

                    End With

                    ' Runs the batch on ConnectionString. The lock checks used the system
                    ' connection, but the Where subqueries also read Aud_UserSerie and
                    ' Aud_UserSucursal here, so both connections must reach those tables.
                    Dim dtResultado As DataTable = SqlHelper.ExecuteDatatable(strSQLString.ToString(), Me.ConnectionString)

                    ' No table or zero rows falls through to the empty list at the end, and
                    ' FieldName is left unchanged.
                    If dtResultado IsNot Nothing AndAlso dtResultado.Rows.Count > 0 Then

                        ' Must happen before the mapping loop, because GetEntityObjects takes
                        ' column names from this property rather than from an argument.
                        Me.FieldName = FieldName

                        Dim listaResultado As New List(Of CLS_gMaestraInfo)
                        For Each row As DataRow In dtResultado.Rows
                            ' Each row becomes its own CLS_gMaestraInfo. A row missing a column
                            ' that GetEntityObjects reads without a Contains check makes the whole
                            ' call throw.
                            listaResultado.Add(Me.GetEntityObjects(row))
                        Next

                        Return listaResultado
                    End If
                End If
            End With
        Catch ex As Exception
            ' Every failure, including FormatOrigenList's ArgumentException and SQL errors,
            ' reaches the caller as a plain Exception holding only the original message. The
            ' original type and inner exception are not attached.
            Throw New Exception(ex.Message)
        End Try
        ' Reached when HeaderTableName is empty or when the batch returns no rows.
        Return New List(Of CLS_gMaestraInfo)
    End Function

    ''' <summary>
    ''' Takes the same inputs and applies the same filters, lock rules and result shape as
    ''' GetEntityObjectsbyMesAño_Generic. The only difference in the generated SQL is how each row's
    ''' ClaveProdServ values are joined: STRING_AGG with the separator ' , ' instead of STUFF over
    ''' FOR XML with a bare comma.
    ''' </summary>
    Public Function GetEntityObjectsbyMesAño_Generic_OLD(ByVal Mes As String, ByVal Anio As Integer, ByVal IncludeXML As Boolean, ByVal FieldName As Guardata.Core.EntityObjects.CLS_gMaestraInfo.FieldNames, Optional ByVal Origen As String = "'Clientes','Proveedores','Recibos de Nómina'", Optional ByVal BookName As String = "gMaestraSAT") As List(Of EntityObjects.CLS_gMaestraInfo)
        Try
            ' An unquoted or unterminated literal, such as "Clientes" or "'Clientes", throws
            ' ArgumentException here. The Catch at the end of the method rewraps it.
            Origen = FormatOrigenList(Origen)
            ' An Origen of Nothing, blanks or only commas ends the call before any database
            ' access.
            If String.IsNullOrEmpty(Origen) Then Return New List(Of CLS_gMaestraInfo)

            ' Table-name lookups go through a CLS_MAESTRA that uses this instance's
            ' ConnectionString.
            Dim oBookDal As New CLS_MAESTRA
            oBookDal.ConnectionString = Me.m_ConnectionString

            With oBookDal
                ' HeaderTableName is overwritten here whether or not the rest of the call
                ' succeeds.
                Me.HeaderTableName = .GetHeaderTableName(BookName)
                'Obtenemos el nombre de la tabla comprobante Maestra
                Dim tablaENCGmaestra As String = String.Empty
                Dim tablaDETGmaestra As String = String.Empty
                ' Only the name gmaestrasat, in any letter case, selects the SAT comprobante
                ' header and detail tables.
                If BookName.ToLower().Equals("gmaestrasat") Then
                    tablaENCGmaestra = .GetHeaderTableName("gComprobanteSATENC")
                    tablaDETGmaestra = .GetDetailTableName("gComprobanteSATENC")
                Else
                    tablaENCGmaestra = .GetHeaderTableName("gComprobanteENC")
                    tablaDETGmaestra = .GetDetailTableName("gComprobanteENC")
                End If

                ' Without a master table name the method skips straight to the empty list.
                If Not String.IsNullOrEmpty(Me.HeaderTableName) Then

                    Dim whereOrigen, whereSucursal As String

                    ' A row must satisfy one of two branches: customers and payroll receipts in
                    ' one, suppliers in the other.
                    whereOrigen = String.Format("Maestra.{0} IN ('Clientes','Recibos de Nómina')", FieldName.Origen)
                    whereSucursal = String.Format("Maestra.{0} = 'Proveedores'", FieldName.Origen)

                    Dim Sql As String
                    Dim result As Integer
                    'Validamos si esta activado el BLOQUEO por SERIE_USUARIO 
                    Sql = $"if exists(select cve_bloq from dbconf_bloq where des_bloq = 'aud_userserie' and Estatus = 'A') and exists(select num_doc from Aud_UserSerie where AsignadoAUsuario = '{Replace(PROCNASA.GLOBAL.gUsuario.Iniciales, "'", "''")}' and num_doc > 0) select 1; else select 0;"
                    ' A scalar of 1 means the serie lock is active and the user has assigned
                    ' series, and 0 means otherwise. Only a positive value adds the restriction.
                    result = SqlHelper.ExecuteScalar(Sql, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

                    'Si el usuario además del BLOQUEO cuenta con series LE AGREGAMOS EL WHERE, CASO CONTRARIO NO 
                    If result > 0 Then
                        ' Limits customer and payroll rows to the series assigned to the user's
                        ' initials.
                        whereOrigen = whereOrigen + String.Format(" and Maestra.{0} in (select UserSerie.Serie from Aud_UserSerie UserSerie where UserSerie.AsignadoAusuario = '{1}' and UserSerie.num_doc > 0)", FieldName.Serie, Replace(PROCNASA.GLOBAL.gUsuario.Iniciales, "'", "''"))
                    End If

                    ' A Folio column named FolioSAT skips the sucursal lock check entirely,
                    ' leaving suppliers unfiltered by sucursal.
                    If Not (String.Compare(FieldName.Folio, "FolioSAT", True) = 0) Then
                        Sql = $"if exists(select cve_bloq from dbconf_bloq where des_bloq = 'aud_usersucursal' and Estatus = 'A') and exists(select num_doc from Aud_UserSucursal where AsignadoAUsuario = '{Replace(PROCNASA.GLOBAL.gUsuario.Iniciales, "'", "''")}' and num_doc > 0) select 1; else select 0;"
                        ' The scalar from the serie check is reused and overwritten with the
                        ' sucursal lock result.
                        result = SqlHelper.ExecuteScalar(Sql, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                        'Si el usuario además del BLOQUEO cuenta con sucursales LE AGREGAMOS EL WHERE, CASO CONTRARIO NO 
                        If result > 0 Then
                            ' Limits supplier rows to the sucursales assigned to the user's
                            ' initials.
                            whereSucursal = whereSucursal + String.Format(" and Maestra.{0} in (select UserSucursal.Sucursal from Aud_UserSucursal UserSucursal where UserSucursal.AsignadoAusuario = '{1}' and UserSucursal.num_doc > 0)", FieldName.Sucursal, Replace(PROCNASA.GLOBAL.gUsuario.Iniciales, "'", "''"))
                        End If
                    End If

                    ' With both locks on, the filter reads " AND ((Maestra.Origen = 'Proveedores'
                    ' and Maestra.Sucursal in (...)) or (Maestra.Origen IN (...) and Maestra.Serie
                    ' in (...)))", assuming columns named Origen, Sucursal and Serie.
                    Dim Where As String = String.Format(" AND (({0}) or ({1}))", whereSucursal, whereOrigen)

                    ' Builds a single batch: staging tables first, then inserts, key aggregation
                    ' and the final joined SELECT.
                    Dim strSQLString As New Text.StringBuilder
                    With strSQLString
                        'Declaramos la tabla temporal donde se almacenaran los resultados
                        .Append(
                                "
                                DECLARE @tmp AS TABLE (
	                            [NUM_DOC] [numeric](9, 0) PRIMARY KEY,")
                        ' The staging columns take their names from FieldName, so a different
                        ' FieldNames set changes the SQL without touching this code.
                        .AppendFormat("[{0}] [nvarchar](255) NULL, ", FieldName.TipoComprobante)
                        .AppendFormat("[{0}] [nvarchar](100) NULL,", FieldName.Folio)
                        .AppendFormat("[{0}] [nvarchar](100) NULL,", FieldName.Origen)
                        .AppendFormat("[{0}] [nvarchar](500) NULL,", FieldName.RazonSocialEmisor)
                        .AppendFormat("[{0}] [nvarchar](500) NULL,", FieldName.RazonSocialReceptor)
                        .AppendFormat("[{0}] [nvarchar](300) NULL,", FieldName.RFCEmisor)
                        .AppendFormat("[{0}] [nvarchar](300) NULL,", FieldName.RFCReceptor)

                        .AppendFormat("[{0}] [nvarchar](100) NULL,", FieldName.Serie)
                        .AppendFormat("[{0}] [nvarchar](300) NULL,", FieldName.uuid)
                        .AppendFormat("[{0}] [nvarchar](max) NULL,", FieldName.XML)

                        .AppendFormat("[{0}] [nvarchar](255) NULL,", FieldName.Mes)
                        .AppendFormat("[{0}] [nvarchar](500) NULL,", FieldName.Moneda)
                        .AppendFormat("[{0}] [nvarchar](4000) NULL,", FieldName.Informacion)
                        .AppendFormat("[{0}] [nvarchar](300) NULL,", FieldName.ClaveNomina)
                        .AppendFormat("[{0}] [nvarchar](300) NULL,", FieldName.TipoNomina)
                        .AppendFormat("[{0}] [nvarchar](300) NULL,", FieldName.PeriodicidadPago)
                        .AppendFormat("[{0}] [nvarchar](4000) NULL,", FieldName.AcuseCancelado)
                        .AppendFormat("[{0}] [nvarchar](100) NULL,", FieldName.VersionCFDI)
                        .AppendFormat("[{0}] [nvarchar](500) NULL,", FieldName.FormaDePago)
                        .AppendFormat("[{0}] [nvarchar](500) NULL,", FieldName.MetodoDePago)

                        .AppendFormat("[{0}] [nvarchar](50) NULL,", FieldName.EstatusSAT)
                        .AppendFormat("[{0}] [nvarchar](50) NULL,", FieldName.FechaIniSAT)
                        .AppendFormat("[{0}] [nvarchar](500) NULL,", FieldName.LugarExpedicion)

                        .AppendFormat("[{0}] [datetime] NULL,", FieldName.FechaTimbrado)
                        .AppendFormat("[{0}] [datetime] NULL,", FieldName.FechaPago)
                        .AppendFormat("[{0}] [datetime] NULL,", FieldName.FechaGeneracionPoliza)
                        .AppendFormat("[{0}] [datetime] NULL,", FieldName.FechaFacturacion)
                        .AppendFormat("[{0}] [datetime] NULL,", FieldName.FechaCancelacion)
                        .AppendFormat("[{0}] [datetime] NULL,", FieldName.FechaCambioEstatus)
                        .AppendFormat("[{0}] [bit] NULL,", FieldName.PolizaGenerada)
                        .AppendFormat("[{0}] [float] NULL,", FieldName.AgrupacionId)
                        .AppendFormat("[{0}] [float] NULL,", FieldName.IdPDF)
                        .AppendFormat("[{0}] [float] NULL,", FieldName.Iva)
                        .AppendFormat("[{0}] [float] NULL,", FieldName.Subtotal)
                        .AppendFormat("[{0}] [float] NULL,", FieldName.Total)
                        .AppendFormat("[{0}] [float] NULL,", FieldName.Año)
                        .AppendFormat("[{0}] [float] NULL,", FieldName.Cancelado)
                        .AppendFormat("[{0}] [float] NULL,", FieldName.TipoDeCambio)
                        .AppendFormat("[{0}] [float] NULL,", FieldName.IsValid)
                        .AppendFormat("[{0}] [float] NULL,", FieldName.CanceladoContabilizado)
                        .AppendFormat("[{0}] [float] NULL,", FieldName.Descuento)
                        .AppendFormat("[{0}] [float] NULL,", FieldName.ISHPorcentaje)
                        .AppendFormat("[{0}] [float] NULL,", FieldName.ISHImporte)
                        .AppendFormat("[{0}] [float] NULL", FieldName.MontoPago)
                        .Append("
                            )

                            DECLARE @tmp2 TABLE(
	                            id INT PRIMARY KEY,
	                            idgMaestra INT
                            )

                            DECLARE @tmp3 TABLE(
	                            idgMaestra INT ,
	                            claveprodserv VARCHAR(50)
                            )
                        ")

                        ' The INSERT list and its SELECT pair columns by position. Reordering one
                        ' list without the other silently puts values into the wrong columns or
                        ' fails on type conversion.
                        .Append(
                            "
                            INSERT INTO @tmp(
	                            Num_doc, ")

                        .AppendFormat("{0}, ", FieldName.AgrupacionId)
                        .AppendFormat("{0}, ", FieldName.Año)
                        .AppendFormat("{0}, ", FieldName.Cancelado)
                        .AppendFormat("{0}, ", FieldName.CanceladoContabilizado)
                        .AppendFormat("{0}, ", FieldName.ClaveNomina)
                        .AppendFormat("{0}, ", FieldName.FechaFacturacion)
                        .AppendFormat("{0}, ", FieldName.FechaGeneracionPoliza)
                        .AppendFormat("{0}, ", FieldName.FechaPago)
                        .AppendFormat("{0}, ", FieldName.FechaTimbrado)
                        .AppendFormat("{0}, ", FieldName.Folio)
                        .AppendFormat("{0}, ", FieldName.IdPDF)
                        .AppendFormat("{0}, ", FieldName.Informacion)
                        .AppendFormat("{0}, ", FieldName.IsValid)
                        .AppendFormat("{0}, ", FieldName.Iva)
                        .AppendFormat("{0}, ", FieldName.Mes)
                        .AppendFormat("{0}, ", FieldName.Moneda)
                        .AppendFormat("{0}, ", FieldName.Origen)
                        .AppendFormat("{0}, ", FieldName.PeriodicidadPago)
                        .AppendFormat("{0}, ", FieldName.PolizaGenerada)
                        .AppendFormat("{0}, ", FieldName.RazonSocialEmisor)
                        .AppendFormat("{0}, ", FieldName.RazonSocialReceptor)
                        .AppendFormat("{0}, ", FieldName.RFCEmisor)
                        .AppendFormat("{0}, ", FieldName.RFCReceptor)
                        .AppendFormat("{0}, ", FieldName.Serie)
                        .AppendFormat("{0}, ", FieldName.Subtotal)
                        .AppendFormat("{0}, ", FieldName.TipoComprobante)
                        .AppendFormat("{0}, ", FieldName.TipoDeCambio)
                        .AppendFormat("{0}, ", FieldName.TipoNomina)
                        .AppendFormat("{0}, ", FieldName.Total)
                        .AppendFormat("{0}, ", FieldName.uuid)
                        .AppendFormat("{0}, ", FieldName.AcuseCancelado)

                        .AppendFormat("{0}, ", FieldName.Descuento)
                        .AppendFormat("{0}, ", FieldName.ISHPorcentaje)
                        .AppendFormat("{0}, ", FieldName.ISHImporte)

                        .AppendFormat("{0}, ", FieldName.VersionCFDI)
                        .AppendFormat("{0}, ", FieldName.FormaDePago)
                        .AppendFormat("{0}, ", FieldName.MetodoDePago)
                        .AppendFormat("{0} ", FieldName.MontoPago)

                        ' The optional XML column must be appended consistently to the INSERT list
                        ' and the SELECT list.
                        If IncludeXML Then
                            .AppendLine($",{FieldName.XML} ")
                        End If
                        .AppendLine(")")
                        .AppendLine($"SELECT ")

                        .AppendFormat("{0}, ", FieldName.ID)
                        .AppendFormat("{0}, ", FieldName.AgrupacionId)
                        .AppendFormat("{0}, ", FieldName.Año)
                        .AppendFormat("{0}, ", FieldName.Cancelado)
                        .AppendFormat("{0}, ", FieldName.CanceladoContabilizado)
                        .AppendFormat("{0}, ", FieldName.ClaveNomina)
                        .AppendFormat("{0}, ", FieldName.FechaFacturacion)
                        .AppendFormat("{0}, ", FieldName.FechaGeneracionPoliza)
                        .AppendFormat("{0}, ", FieldName.FechaPago)
                        .AppendFormat("{0}, ", FieldName.FechaTimbrado)
                        .AppendFormat("{0}, ", FieldName.Folio)
                        .AppendFormat("{0}, ", FieldName.IdPDF)
                        .AppendFormat("{0}, ", FieldName.Informacion)
                        .AppendFormat("{0}, ", FieldName.IsValid)
                        'Obtenemos el iva en pesos
                        .AppendLine(String.Format("case when isnull({2},0)>0 And ({1} Not in ('MXN')) and ({1} not in ('PESOS')) then {0}*{2} else {0} end as {0}, ", FieldName.Iva, FieldName.Moneda, FieldName.TipoDeCambio))

                        .AppendFormat("{0}, ", FieldName.Mes)
                        .AppendFormat("{0}, ", FieldName.Moneda)
                        .AppendFormat("{0}, ", FieldName.Origen)
                        .AppendFormat("{0}, ", FieldName.PeriodicidadPago)
                        .AppendFormat("{0}, ", FieldName.PolizaGenerada)
                        .AppendFormat("{0}, ", FieldName.RazonSocialEmisor)
                        .AppendFormat("{0}, ", FieldName.RazonSocialReceptor)
                        .AppendFormat("{0}, ", FieldName.RFCEmisor)
                        .AppendFormat("{0}, ", FieldName.RFCReceptor)
                        .AppendFormat("{0}, ", FieldName.Serie)
                        ' Subtotal follows the same rule as Iva and Total. For example, 200 in
                        ' 'EUR' at rate 20 becomes 4000, while 'PESOS', a NULL rate or a rate of 0
                        ' leave 200.
                        .AppendLine(String.Format("case when isnull({2},0)>0 And ({1} Not in ('MXN')) and ({1} not in ('PESOS')) then {0}*{2} else {0} end as {0}, ", FieldName.Subtotal, FieldName.Moneda, FieldName.TipoDeCambio))

                        .AppendFormat("{0}, ", FieldName.TipoComprobante)
                        .AppendFormat("{0}, ", FieldName.TipoDeCambio)
                        .AppendFormat("{0}, ", FieldName.TipoNomina)
                        'SE OPTA QUE SEA DIRECTA EN CASO DE QUE NO TRAIGA EL TIPO DE CAMBIO
                        .AppendLine(String.Format("case when isnull({2},0)>0 And ({1} Not in ('MXN')) and ({1} not in ('PESOS')) then {0}*{2} else {0} end as {0}, ", FieldName.Total, FieldName.Moneda, FieldName.TipoDeCambio))
                        .AppendFormat("{0}, ", FieldName.uuid)
                        .AppendFormat("{0}, ", FieldName.AcuseCancelado)
                        .AppendFormat("{0}, ", FieldName.Descuento)
                        .AppendFormat("{0}, ", FieldName.ISHPorcentaje)
                        .AppendFormat("{0}, ", FieldName.ISHImporte)

                        .AppendFormat("{0}, ", FieldName.VersionCFDI)
                        .AppendFormat("{0}, ", FieldName.FormaDePago)
                        .AppendFormat("{0}, ", FieldName.MetodoDePago)
                        .AppendFormat("{0} ", FieldName.MontoPago)

                        If IncludeXML Then
                            .AppendLine($",{FieldName.XML} ")
                        End If

                        ' Only positive NUM_DOC values of the requested year, month and origins
                        ' are staged, further narrowed by the lock branches.
                        .AppendLine($"FROM {Me.HeaderTableName} Maestra WHERE (NUM_DOC > 0) AND ({FieldName.Año} = '{Anio}') AND ({FieldName.Mes} = '{Replace(Mes, "'", "''")}') AND ({FieldName.Origen} IN ({Origen})){Where}")
                        ' Maps comprobante headers to staged master rows through idgmaestrasat or
                        ' idgmaestra, depending on whether BookName is the SAT book.
                        .Append(
                                $"INSERT INTO @tmp2
                                    (
	                                    id,
	                                    idgMaestra
                                    )
                                    SELECT DISTINCT 
	                                    Enc.NUM_DOC,
	                                    T.NUM_DOC
                                    FROM
	                                    @tmp T
                                    INNER JOIN
	                                    {tablaENCGmaestra} Enc
                                    ON
	                                    T.NUM_DOC = Enc.{IIf(BookName.ToLower().Equals("gmaestrasat"), "idgmaestrasat", "idgmaestra")}
                                    ")

                        ' Deduplicates detail keys per master row, with NULL keys stored as empty
                        ' strings.
                        .Append(
                                $"
                                INSERT INTO @tmp3
                                (
	                                idgMaestra,
	                                claveprodserv
                                )
                                SELECT DISTINCT 
	                                idgMaestra,
	                                COALESCE(ClaveProdServ,'')
                                FROM
	                                @tmp2 T
                                INNER JOIN
	                                {tablaDETGmaestra} Det 
                                ON
	                                T.id = Det.NUM_DOC
                                GROUP BY idgMaestra, ClaveProdServ
                              ")

                        ' STRING_AGG joins each master row's keys with ' , ', so keys A and B give
                        ' 'A , B' rather than the 'A,B' that GetEntityObjectsbyMesAño_Generic
                        ' produces. Code that splits ClaveProdServ sees a different separator
                        ' depending on which method ran.
                        .Append(
                            "
                                SELECT 
	                            idgMaestra
	                            ,STRING_AGG(ClaveProdServ,' , ') as ClaveProdServ
	                            INTO #TMP4
                                FROM
	                                @tmp3
                                GROUP BY 
                                idgMaestra
                            ")
                        ' Selects the staged columns plus the aggregated key list, lowering
                        ' TipoComprobante as the other query does.
                        .Append(
                            "
                                    SELECT 
	                                Num_doc, ")

                        .AppendFormat("{0}, ", FieldName.AgrupacionId)
                        .AppendFormat("{0}, ", FieldName.Año)
                        .AppendFormat("{0}, ", FieldName.Cancelado)
                        .AppendFormat("{0}, ", FieldName.CanceladoContabilizado)
                        .AppendFormat("{0}, ", FieldName.ClaveNomina)
                        .AppendFormat("{0}, ", FieldName.FechaFacturacion)
                        .AppendFormat("{0}, ", FieldName.FechaGeneracionPoliza)
                        .AppendFormat("{0}, ", FieldName.FechaPago)
                        .AppendFormat("{0}, ", FieldName.FechaTimbrado)
                        .AppendFormat("{0}, ", FieldName.Folio)
                        .AppendFormat("{0}, ", FieldName.IdPDF)
                        .AppendFormat("{0}, ", FieldName.Informacion)
                        .AppendFormat("{0}, ", FieldName.IsValid)
                        .AppendFormat("{0}, ", FieldName.Iva)
                        .AppendFormat("{0}, ", FieldName.Mes)
                        .AppendFormat("{0}, ", FieldName.Moneda)
                        .AppendFormat("{0}, ", FieldName.Origen)
                        .AppendFormat("{0}, ", FieldName.PeriodicidadPago)
                        .AppendFormat("{0}, ", FieldName.PolizaGenerada)
                        .AppendFormat("{0}, ", FieldName.RazonSocialEmisor)
                        .AppendFormat("{0}, ", FieldName.RazonSocialReceptor)
                        .AppendFormat("{0}, ", FieldName.RFCEmisor)
                        .AppendFormat("{0}, ", FieldName.RFCReceptor)
                        .AppendFormat("{0}, ", FieldName.Serie)
                        .AppendFormat("{0}, ", FieldName.Subtotal)
                        .AppendFormat("LOWER({0}) AS {0}, ", FieldName.TipoComprobante)
                        .AppendFormat("{0}, ", FieldName.TipoDeCambio)
                        .AppendFormat("{0}, ", FieldName.TipoNomina)
                        .AppendFormat("{0}, ", FieldName.Total)
                        .AppendFormat("{0}, ", FieldName.uuid)
                        .AppendFormat("{0}, ", FieldName.AcuseCancelado)
                        .AppendFormat("{0}, ", FieldName.Descuento)
                        .AppendFormat("{0}, ", FieldName.ISHPorcentaje)
                        .AppendFormat("{0}, ", FieldName.ISHImporte)

                        .AppendFormat("{0}, ", FieldName.VersionCFDI)
                        .AppendFormat("{0}, ", FieldName.FormaDePago)
                        .AppendFormat("{0}, ", FieldName.MetodoDePago)
                        .AppendFormat("{0}, ", FieldName.MontoPago)
                        .Append("T3.ClaveProdServ ")


                        If IncludeXML Then
                            .AppendLine($",{FieldName.XML} ")
                        End If

                        ' Master rows without a linked header or without detail lines are dropped
                        ' by this join. #TMP4 is then dropped within the same batch.
                        .Append(
                            "
                                 FROM 
	                                @tmp  T1
                                INNER JOIN
	                                #tmp4 T3
                                ON
	                                T1.NUM_DOC = T3.idgMaestra


                                DROP TABLE #TMP4 "
                        )

                    End With

                    ' The batch runs on ConnectionString, while the lock checks above ran on the
                    ' system connection.
                    Dim dtResultado As DataTable = SqlHelper.ExecuteDatatable(strSQLString.ToString(), Me.ConnectionString)

                    If dtResultado IsNot Nothing AndAlso dtResultado.Rows.Count > 0 Then

                        ' Stores the column names before mapping, because GetEntityObjects reads
                        ' them from the instance.
                        Me.FieldName = FieldName

                        Dim listaResultado As New List(Of CLS_gMaestraInfo)
                        For Each row As DataRow In dtResultado.Rows
                            ' Each DataRow is mapped independently into a new entity.
                            listaResultado.Add(Me.GetEntityObjects(row))
                        Next

                        Return listaResultado
                    End If
                End If
            End With
        Catch ex As Exception
            ' Errors are rethrown as a plain Exception with the message only.
            Throw New Exception(ex.Message)
        End Try
        ' Empty list when the master table did not resolve or no rows matched.
        Return New List(Of CLS_gMaestraInfo)
    End Function

    ''' <summary>
    ''' Copies one result row into a new CLS_gMaestraInfo, reading each column by the name held in
    ''' the FieldName property. A DBNull leaves the property at its default. Values are assigned
    ''' from Object through Visual Basic implicit conversion, so a value that cannot convert to the
    ''' property's type throws. Columns a row may lack are checked with Columns.Contains first, and
    ''' every other column must exist in the row.
    ''' </summary>
    Public Function GetEntityObjects(ByVal Row As DataRow) As EntityObjects.CLS_gMaestraInfo
        Try
            Dim Obj As New CLS_gMaestraInfo
            With Obj

                ' Unguarded reads like this one throw if the column is absent, which ends the
                ' mapping of the whole result set.
                If Not IsDBNull(Row(FieldName.FechaTimbrado)) Then .FechaTimbrado = Row(FieldName.FechaTimbrado)
                If Not IsDBNull(Row(FieldName.Folio)) Then .Folio = Row(FieldName.Folio)
                If Not IsDBNull(Row(FieldName.ID)) Then .ID = Row(FieldName.ID)
                If Not IsDBNull(Row(FieldName.Iva)) Then .Iva = Row(FieldName.Iva)
                If Not IsDBNull(Row(FieldName.Origen)) Then .Origen = Row(FieldName.Origen)
                If Not IsDBNull(Row(FieldName.RazonSocialEmisor)) Then .RazonSocialEmisor = Row(FieldName.RazonSocialEmisor)
                If Not IsDBNull(Row(FieldName.RazonSocialReceptor)) Then .RazonSocialReceptor = Row(FieldName.RazonSocialReceptor)
                If Not IsDBNull(Row(FieldName.RFCEmisor)) Then .RFCEmisor = Row(FieldName.RFCEmisor)

                If Not IsDBNull(Row(FieldName.RFCReceptor)) Then .RFCReceptor = Row(FieldName.RFCReceptor)
                If Not IsDBNull(Row(FieldName.Serie)) Then .Serie = Row(FieldName.Serie)
                If Not IsDBNull(Row(FieldName.Subtotal)) Then .Subtotal = Row(FieldName.Subtotal)
                If Not IsDBNull(Row(FieldName.Total)) Then .Total = Row(FieldName.Total)
                If Not IsDBNull(Row(FieldName.uuid)) Then .uuid = Row(FieldName.uuid)
                ' XML exists only when the query was built with IncludeXML, hence the Contains
                ' guard.
                If Row.Table.Columns.Contains(FieldName.XML) Then If Not IsDBNull(Row(FieldName.XML)) Then .XML = Row(FieldName.XML)

                If Not IsDBNull(Row(FieldName.IdPDF)) Then .IdPDF = Row(FieldName.IdPDF)
                ' Lowered here as well, so rows from a source without LOWER still come out
                ' lowercase. Convert.ToString turns non-string values into text first.
                If Not IsDBNull(Row(FieldName.TipoComprobante)) Then .TipoComprobante = Convert.ToString(Row(FieldName.TipoComprobante)).ToLower()

                If Not IsDBNull(Row(FieldName.AgrupacionId)) Then .AgrupacionId = Row(FieldName.AgrupacionId)
                If Not IsDBNull(Row(FieldName.Año)) Then .Año = Row(FieldName.Año)
                If Not IsDBNull(Row(FieldName.Mes)) Then .Mes = Row(FieldName.Mes)
                If Not IsDBNull(Row(FieldName.Cancelado)) Then .Cancelado = Row(FieldName.Cancelado)
                If Not IsDBNull(Row(FieldName.Moneda)) Then .Moneda = Row(FieldName.Moneda)
                If Not IsDBNull(Row(FieldName.TipoDeCambio)) Then .TipoDeCambio = Row(FieldName.TipoDeCambio)
                If Not IsDBNull(Row(FieldName.Informacion)) Then .Informacion = Row(FieldName.Informacion)
                If Not IsDBNull(Row(FieldName.IsValid)) Then .IsValid = Row(FieldName.IsValid)

                If Not IsDBNull(Row(FieldName.ClaveNomina)) Then .ClaveNomina = Row(FieldName.ClaveNomina)
                If Not IsDBNull(Row(FieldName.TipoNomina)) Then .TipoNomina = Row(FieldName.TipoNomina)
                If Not IsDBNull(Row(FieldName.PeriodicidadPago)) Then .PeriodicidadPago = Row(FieldName.PeriodicidadPago)
                If Not IsDBNull(Row(FieldName.FechaPago)) Then .FechaPago = Row(FieldName.FechaPago)
                ' PolizaGenerada is a bit column, so its value arrives as Boolean.
                If Not IsDBNull(Row(FieldName.PolizaGenerada)) Then .PolizaGenerada = Row(FieldName.PolizaGenerada)
                If Not IsDBNull(Row(FieldName.FechaGeneracionPoliza)) Then .FechaGeneracionPoliza = Row(FieldName.FechaGeneracionPoliza)
                If Not IsDBNull(Row(FieldName.FechaFacturacion)) Then .FechaFacturacion = Row(FieldName.FechaFacturacion)

                If Not IsDBNull(Row(FieldName.CanceladoContabilizado)) Then .CanceladoContabilizado = Row(FieldName.CanceladoContabilizado)

                If Not IsDBNull(Row(FieldName.AcuseCancelado)) Then .AcuseCancelado = Row(FieldName.AcuseCancelado)

                'CAMPOS NUEVOS
                If Not IsDBNull(Row(FieldName.Descuento)) Then .Descuento = Row(FieldName.Descuento)
                If Not IsDBNull(Row(FieldName.ISHPorcentaje)) Then .ISHPorcentaje = Row(FieldName.ISHPorcentaje)
                If Not IsDBNull(Row(FieldName.ISHImporte)) Then .ISHImporte = Row(FieldName.ISHImporte)

                'FACTURA ELECTRONICA
                If Not IsDBNull(Row(FieldName.VersionCFDI)) Then .VersionCFDI = Row(FieldName.VersionCFDI)
                If Not IsDBNull(Row(FieldName.FormaDePago)) Then .FormaDePago = Row(FieldName.FormaDePago)
                If Not IsDBNull(Row(FieldName.MetodoDePago)) Then .MetodoDePago = Row(FieldName.MetodoDePago)

                ' EstatusSAT, FechaIniSAT, FechaUltSAT, LugarExpedicion and the Observaciones
                ' columns are read only when the row has them. Otherwise the properties keep their
                ' defaults.
                If Row.Table.Columns.Contains(FieldName.EstatusSAT) Then If Not IsDBNull(Row(FieldName.EstatusSAT)) Then .EstatusSAT = Row(FieldName.EstatusSAT)
                If Row.Table.Columns.Contains(FieldName.FechaIniSAT) Then If Not IsDBNull(Row(FieldName.FechaIniSAT)) Then .FechaIniSAT = Row(FieldName.FechaIniSAT)
                If Row.Table.Columns.Contains(FieldName.FechaUltSAT) Then If Not IsDBNull(Row(FieldName.FechaUltSAT)) Then .FechaUltSAT = Row(FieldName.FechaUltSAT)

                'Nuevo campo agregado
                If Not IsDBNull(Row(FieldName.MontoPago)) Then .MontoPago = Row(FieldName.MontoPago)

                If Row.Table.Columns.Contains(FieldName.LugarExpedicion) Then If Not IsDBNull(Row(FieldName.LugarExpedicion)) Then .LugarExpedicion = Row(FieldName.LugarExpedicion)

                If Row.Table.Columns.Contains(FieldName.Observaciones1) Then If Not IsDBNull(Row(FieldName.Observaciones1)) Then .Observaciones1 = Row(FieldName.Observaciones1)
                If Row.Table.Columns.Contains(FieldName.Observaciones2) Then If Not IsDBNull(Row(FieldName.Observaciones2)) Then .Observaciones2 = Row(FieldName.Observaciones2)
                If Row.Table.Columns.Contains(FieldName.Observaciones3) Then If Not IsDBNull(Row(FieldName.Observaciones3)) Then .Observaciones3 = Row(FieldName.Observaciones3)
                If Row.Table.Columns.Contains(FieldName.Observaciones4) Then If Not IsDBNull(Row(FieldName.Observaciones4)) Then .Observaciones4 = Row(FieldName.Observaciones4)
                If Row.Table.Columns.Contains(FieldName.Observaciones5) Then If Not IsDBNull(Row(FieldName.Observaciones5)) Then .Observaciones5 = Row(FieldName.Observaciones5)
                'DATOS DE LA CONSULTA DE CLAVE PROD SERV
                If Row.Table.Columns.Contains("ClaveProdServ") Then If Not IsDBNull(Row("ClaveProdServ")) Then .ClaveProdServ = Row("ClaveProdServ")
            End With
            ' ClaveProdServ, read just above under its literal name, holds the joined key list
            ' that the query methods add to each row.
            Return Obj

        Catch ex As Exception
            ' Any mapping error, such as a missing unguarded column or a failed conversion, is
            ' rethrown as a plain Exception carrying only its message.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Parses a list of single-quoted literals separated by commas and/or whitespace and rebuilds
    ''' it in canonical form. Inside a literal, two apostrophes stand for one, and each parsed value
    ''' is re-escaped the same way on output. For example, " 'Clientes' ,'A''B' " gives the values
    ''' Clientes and A'B and returns "'Clientes','A''B'".
    ''' </summary>
    Private Shared Function FormatOrigenList(ByVal Origen As String) As String
        ' Nothing is treated as an empty string, which produces an empty result.
        Dim texto As String = If(Origen, String.Empty).Trim()
        Dim valores As New List(Of String)
        Dim i As Integer = 0
        While i < texto.Length
            ' Any run of commas and whitespace between literals is skipped, so ",," or a trailing
            ' comma is accepted.
            If texto(i) = ","c OrElse Char.IsWhiteSpace(texto(i)) Then
                i += 1
                Continue While
            End If
            ' Any other character outside a literal is rejected, such as an unquoted word or text
            ' directly after a closing quote like "'A'B'".
            If texto(i) <> "'"c Then Throw New ArgumentException("Formato de origen no válido.", NameOf(Origen))
            Dim valor As New Text.StringBuilder
            Dim cerrado As Boolean = False
            ' Steps past the opening quote before collecting the value.
            i += 1
            While i < texto.Length
                If texto(i) = "'"c Then
                    ' A doubled apostrophe keeps one apostrophe and consumes both characters. A
                    ' single apostrophe closes the literal.
                    If i + 1 < texto.Length AndAlso texto(i + 1) = "'"c Then
                        valor.Append("'"c)
                        i += 2
                    Else
                        i += 1
                        cerrado = True
                        Exit While
                    End If
                Else
                    valor.Append(texto(i))
                    i += 1
                End If
            End While
            ' Input that ends inside a literal, such as "'Clientes", never sets cerrado and is
            ' rejected.
            If Not cerrado Then Throw New ArgumentException("Formato de origen no válido.", NameOf(Origen))
            ' Apostrophes in the value are doubled again before quoting, so A'B is emitted as
            ' 'A''B' and the apostrophe stays inside the literal in the caller's SQL.
            valores.Add("'" & valor.ToString().Replace("'", "''") & "'")
        End While
        ' Values are joined with a bare comma. An input with no literals returns an empty string,
        ' which the callers treat as nothing to query.
        Return String.Join(",", valores)
    End Function

End Class
End Namespace
