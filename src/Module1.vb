Imports System.Data.SqlServerCe

''' <summary>
''' Moves data both ways between semicolon-separated CSV files and a SQL Server Compact database
''' file, EmpresaFire.sdf, driven only by command-line arguments. The first argument picks the
''' action: "Trasvasar" empties the database tables with BorrarDatos and then refills them row by
''' row through TrasvasePDA, LineaCsvToArray and EscribeDatosCliente. "Importar" runs ImportarPDA,
''' which queries flagged rows and writes them to CSV files through ToLineaCsv. The second argument
''' is the CSV directory and the third is the directory holding the database. LineaCsvToArray and
''' ToLineaCsv are the two sides of one format: quoted fields, doubled quotes, and line breaks
''' carried as '|'.
''' </summary>
Module Module1

    ''' <summary>
    ''' Entry point that dispatches on the first command-line argument. The two actions share the
    ''' same argument layout, so both need a second argument (CSV folder) and a third (database
    ''' folder) as well.
    ''' </summary>
    Sub Main()
        Dim Accion As String
        ' GetCommandLineArgs(0) is the executable path, so a length above 1 means at least an
        ' action word was given after it.
        If Environment.GetCommandLineArgs.Length > 1 Then
            Accion = Environment.GetCommandLineArgs(1)
        Else
            ' An empty action matches neither branch below, so after the message box the program
            ' just ends without touching files or the database.
            Accion = ""
            MsgBox("ERROR NO SE HAN DETECTADO PARAMETROS")
        End If
        ' The comparison is exact and case-sensitive; any other word, such as "trasvasar", does
        ' nothing and shows no message. BorrarDatos must run before TrasvasePDA because the load
        ' only issues plain INSERT statements, so without the clearing step the rows from an
        ' earlier run would stay in the tables next to the newly loaded ones.
        If Accion = "Trasvasar" Then
            BorrarDatos() 'borramos datos e la PDA
            TrasvasePDA() 'rellenamos las tablas de la PDA con los datos de WINFIRE
        ElseIf Accion = "Importar" Then
            ' Export runs on its own and does not clear anything, so it reads whatever the
            ' database holds from earlier loads and device edits.
            ImportarPDA()
        End If

    End Sub

    ''' <summary>
    ''' Loads every CSV file in a fixed sequence, one file per table, sending each parsed line to
    ''' EscribeDatosCliente with a tag that selects the INSERT statement. The CSV folder comes from
    ''' argument 2 here, while the database folder is read from argument 3 inside
    ''' EscribeDatosCliente on every row.
    ''' </summary>
    Sub TrasvasePDA()
        Dim listaDatos() As String
        ' This read sits before the Try, so a missing second argument raises an exception that the
        ' handler below never sees.
        Dim cDirTrabajoPDA As String = Environment.GetCommandLineArgs(2)
        Dim cTabla As String

        ' All file names are fixed and live in the same folder. Each file must exist: the
        ' StreamReader constructor throws when it is missing, the Catch reports the table, and no
        ' later file is loaded.
        Dim cFichClientesPDA As String = cDirTrabajoPDA & "\" & "CLIENTESPDA.csv"
        Dim cFichExtintoresPDA As String = cDirTrabajoPDA & "\" & "EXTINTORESPDA.csv"
        Dim cFichSucursalCliPDA As String = cDirTrabajoPDA & "\" & "SUCURSALCLIPDA.csv"
        Dim cFichRemesasCliPDA As String = cDirTrabajoPDA & "\" & "REMESASCLIENTESPDA.csv"
        Dim cFichRemesasExtPDA As String = cDirTrabajoPDA & "\" & "REMESAPDA.csv"
        Dim cFichIncidenPDA As String = cDirTrabajoPDA & "\" & "INCIDENPDA.csv"
        Dim cFichIncidenPlanPDA As String = cDirTrabajoPDA & "\" & "INCIDENPLANPDA.csv"
        Dim cFichSecIncidenPlanPDA As String = cDirTrabajoPDA & "\" & "SECINCIDENPLANPDA.csv"
        Dim cFichIncRespuestaPDA As String = cDirTrabajoPDA & "\" & "INCRESPUESTA.csv"
        Dim cFichEficaciaPDA As String = cDirTrabajoPDA & "\" & "EFICACIAS.csv"
        Dim cFichAgentGrupoPDA As String = cDirTrabajoPDA & "\" & "AGENTGRUPO.csv"
        Dim cFichTiposPDA As String = cDirTrabajoPDA & "\" & "TIPOS.csv"
        Dim cFichMarcasPDA As String = cDirTrabajoPDA & "\" & "MARCAS.csv"
        Dim cFichConfiguracion As String = cDirTrabajoPDA & "\" & "CONTADORES.csv"
        Dim cFichExt_ListCombo As String = cDirTrabajoPDA & "\" & "EXT_LISTCOMBO.csv" 'tabla auxiliar para rellenar combo de observaciones de los tipos
        Dim cReader As System.IO.StreamReader
        Dim cLinea As String
        ' cTabla is updated before each file is opened, so the error message always names the
        ' table whose file or rows were being processed when the failure happened.
        cTabla = Nothing
        listaDatos = Nothing
        Try
            'VAMOS A RELLENAR LAS TABLAS DE LA PDA:
            'LA TABLA CLIENTES:
            cTabla = "Clientes"
            ' System.Text.Encoding.Default is the system's default code page, the same encoding
            ' ImportarPDA uses when it writes its files, so accented text round-trips between the
            ' two actions.
            cReader = New System.IO.StreamReader(cFichClientesPDA, System.Text.Encoding.Default)
            cLinea = cReader.ReadLine()
            ' ReadLine returns Nothing at the end of the file, but IsNullOrEmpty also stops at the
            ' first blank line, so any lines after a blank one are skipped. No header line is
            ' skipped: the first line is treated as data.
            While String.IsNullOrEmpty(cLinea) = False
                ' Each line becomes an array of fields with apostrophes already doubled, which is
                ' what lets EscribeDatosCliente paste the values straight into quoted SQL
                ' literals.
                listaDatos = LineaCsvToArray(";"c, cLinea)
                'ahora escribimos los datos en la tabla de la PDA:
                EscribeDatosCliente(listaDatos, "Clientes")
                cLinea = cReader.ReadLine()
            End While

            'AHORA EL CSV DE SUCURSALCLI:
            cTabla = "Sucursales"
            ' Resetting listaDatos between files is not needed for correctness, since every loop
            ' pass overwrites it before use.
            listaDatos = Nothing
            ' Each file gets its own reader variable because all readers are closed together at
            ' the end of the Try rather than after their own loop.
            Dim cReaderSucursal As New System.IO.StreamReader(cFichSucursalCliPDA, System.Text.Encoding.Default)
            cLinea = cReaderSucursal.ReadLine()
            While String.IsNullOrEmpty(cLinea) = False
                listaDatos = LineaCsvToArray(";"c, cLinea)
                'ahora escribimos los datos en la tabla de la PDA:
                EscribeDatosCliente(listaDatos, "SucursalCli")
                cLinea = cReaderSucursal.ReadLine()

            End While
            'AHORA EL CSV DE EXTINTORES:
            cTabla = "Extintores"
            listaDatos = Nothing
            ' EXTINTORESPDA.csv rows need at least 45 fields, the widest insert after the Tipos
            ' one.
            Dim cReaderExtintores As New System.IO.StreamReader(cFichExtintoresPDA, System.Text.Encoding.Default)
            cLinea = cReaderExtintores.ReadLine()
            While String.IsNullOrEmpty(cLinea) = False
                listaDatos = LineaCsvToArray(";"c, cLinea)
                'ahora escribimos los datos en la tabla de la PDA:
                EscribeDatosCliente(listaDatos, "Extintores")
                cLinea = cReaderExtintores.ReadLine()

            End While

            'AHORA EL CSV DE REMESASCLIENTES:
            cTabla = "Remesas"
            listaDatos = Nothing
            ' REMESASCLIENTESPDA.csv feeds the REMESASCLIENTES table through the RemesaCli tag.
            Dim cReaderRemesasCli As New System.IO.StreamReader(cFichRemesasCliPDA, System.Text.Encoding.Default)
            cLinea = cReaderRemesasCli.ReadLine()
            While String.IsNullOrEmpty(cLinea) = False
                listaDatos = LineaCsvToArray(";"c, cLinea)
                'ahora escribimos los datos en la tabla de la PDA:
                EscribeDatosCliente(listaDatos, "RemesaCli")
                cLinea = cReaderRemesasCli.ReadLine()
            End While

            'AHORA EL CSV DE INCIDENCIAS:
            cTabla = "Incidencias"
            listaDatos = Nothing
            ' INCIDENPDA.csv is loaded before REMESAPDA.csv, so the incidents are in place before
            ' the per-extinguisher batch rows exist; the order here is simply the sequence of the
            ' blocks.
            Dim cReaderIncidenciasCli As New System.IO.StreamReader(cFichIncidenPDA, System.Text.Encoding.Default)
            cLinea = cReaderIncidenciasCli.ReadLine()
            While String.IsNullOrEmpty(cLinea) = False
                listaDatos = LineaCsvToArray(";"c, cLinea)
                'ahora escribimos los datos en la tabla de la PDA:
                EscribeDatosCliente(listaDatos, "Inciden")
                cLinea = cReaderIncidenciasCli.ReadLine()
            End While

            'AHORA EL CSV DE REMESASEXTINTORES:
            cTabla = "Remesas extintores"
            listaDatos = Nothing
            ' REMESAPDA.csv is the per-extinguisher file and goes to the REM_EXTINTORES table
            ' through the RemesaExt tag, not to REMESASCLIENTES.
            Dim cReaderRemesasExt As New System.IO.StreamReader(cFichRemesasExtPDA, System.Text.Encoding.Default)
            cLinea = cReaderRemesasExt.ReadLine()
            While String.IsNullOrEmpty(cLinea) = False
                listaDatos = LineaCsvToArray(";"c, cLinea)
                'ahora escribimos los datos en la tabla de la PDA:
                EscribeDatosCliente(listaDatos, "RemesaExt")
                cLinea = cReaderRemesasExt.ReadLine()
            End While

            'AHORA EL CSV DE PLAN INCIDENCIAS:
            cTabla = "Plan incidencias"
            listaDatos = Nothing
            ' INCIDENPLANPDA.csv fills EXT_PLAN_INCIDENCIAS and SECINCIDENPLANPDA.csv below fills
            ' EXT_PLAN_SEC_INCIDEN.
            Dim cReaderPlanIncidencias As New System.IO.StreamReader(cFichIncidenPlanPDA, System.Text.Encoding.Default)
            cLinea = cReaderPlanIncidencias.ReadLine()
            While String.IsNullOrEmpty(cLinea) = False
                listaDatos = LineaCsvToArray(";"c, cLinea)
                'ahora escribimos los datos en la tabla de la PDA:
                EscribeDatosCliente(listaDatos, "PlanInciden")
                cLinea = cReaderPlanIncidencias.ReadLine()
            End While
            'AHORA EL CSV DE PLAN SEC INCIDENCIAS:
            cTabla = "Plan sec. incidencias"
            listaDatos = Nothing
            Dim cReaderPlanSecIncidencias As New System.IO.StreamReader(cFichSecIncidenPlanPDA, System.Text.Encoding.Default)
            cLinea = cReaderPlanSecIncidencias.ReadLine()
            While String.IsNullOrEmpty(cLinea) = False
                listaDatos = LineaCsvToArray(";"c, cLinea)
                'ahora escribimos los datos en la tabla de la PDA:
                EscribeDatosCliente(listaDatos, "PlanSecInciden")
                cLinea = cReaderPlanSecIncidencias.ReadLine()

            End While
            'AHORA EL CSV DE RESPUESTA_INCIDENCIA:
            cTabla = "Respuesta incidencias"
            listaDatos = Nothing
            ' INCRESPUESTA.csv needs only two fields per line; both are inserted as text.
            Dim cReaderRespuesta As New System.IO.StreamReader(cFichIncRespuestaPDA, System.Text.Encoding.Default)
            cLinea = cReaderRespuesta.ReadLine()
            While String.IsNullOrEmpty(cLinea) = False
                listaDatos = LineaCsvToArray(";"c, cLinea)
                'ahora escribimos los datos en la tabla de la PDA:
                EscribeDatosCliente(listaDatos, "IncRespuesta")
                cLinea = cReaderRespuesta.ReadLine()
            End While

            'AHORA EL CSV DE Eficacias:
            cTabla = "Eficacias"
            listaDatos = Nothing
            ' EFICACIAS.csv lines need three fields, the first two inserted as numbers.
            Dim cReaderEficacia As New System.IO.StreamReader(cFichEficaciaPDA, System.Text.Encoding.Default)
            cLinea = cReaderEficacia.ReadLine()
            While String.IsNullOrEmpty(cLinea) = False
                listaDatos = LineaCsvToArray(";"c, cLinea)
                'ahora escribimos los datos en la tabla de la PDA:
                EscribeDatosCliente(listaDatos, "Eficacias")
                cLinea = cReaderEficacia.ReadLine()
            End While
            'AHORA EL CSV DE AGENTGRUPO:
            cTabla = "Agente grupo"
            listaDatos = Nothing
            ' AGENTGRUPO.csv lines need five fields, the first two inserted as numbers.
            Dim cReaderAgentGrupo As New System.IO.StreamReader(cFichAgentGrupoPDA, System.Text.Encoding.Default)
            cLinea = cReaderAgentGrupo.ReadLine()
            While String.IsNullOrEmpty(cLinea) = False
                listaDatos = LineaCsvToArray(";"c, cLinea)
                'ahora escribimos los datos en la tabla de la PDA:
                EscribeDatosCliente(listaDatos, "AgentGrupo")
                cLinea = cReaderAgentGrupo.ReadLine()
            End While
            'AHORA EL CSV DE TIPOS:
            cTabla = "Tipos"
            listaDatos = Nothing
            ' TIPOS.csv lines need 51 fields, the widest layout handled by EscribeDatosCliente.
            Dim cReaderTipos As New System.IO.StreamReader(cFichTiposPDA, System.Text.Encoding.Default)
            cLinea = cReaderTipos.ReadLine()
            While String.IsNullOrEmpty(cLinea) = False
                listaDatos = LineaCsvToArray(";"c, cLinea)
                'ahora escribimos los datos en la tabla de la PDA:
                EscribeDatosCliente(listaDatos, "Tipos")
                cLinea = cReaderTipos.ReadLine()
            End While
            'AHORA EL CSV DE MARCAS:
            cTabla = "Marcas"
            listaDatos = Nothing
            ' MARCAS.csv lines need three fields: a numeric identifier, a code and a name.
            Dim cReaderMarcas As New System.IO.StreamReader(cFichMarcasPDA, System.Text.Encoding.Default)
            cLinea = cReaderMarcas.ReadLine()
            While String.IsNullOrEmpty(cLinea) = False
                listaDatos = LineaCsvToArray(";"c, cLinea)
                'ahora escribimos los datos en la tabla de la PDA:
                EscribeDatosCliente(listaDatos, "Marcas")
                cLinea = cReaderMarcas.ReadLine()
            End While

            'AHORA EL CSV DE CONFIGURACION:
            cTabla = "Configuracion"
            listaDatos = Nothing
            ' The file is named CONTADORES.csv but its rows go to the CONFIGURACION table through
            ' the Configuracion tag, with eleven text fields per line.
            Dim cReaderConfiguracion As New System.IO.StreamReader(cFichConfiguracion, System.Text.Encoding.Default)
            cLinea = cReaderConfiguracion.ReadLine()
            While String.IsNullOrEmpty(cLinea) = False
                listaDatos = LineaCsvToArray(";"c, cLinea)
                'ahora escribimos los datos en la tabla de la PDA:
                EscribeDatosCliente(listaDatos, "Configuracion")
                cLinea = cReaderConfiguracion.ReadLine()
            End While

            'AHORA EL CSV DE EXT_LISTCOMBO
            cTabla = "EXT_LISTCOMBO"
            listaDatos = Nothing
            ' EXT_LISTCOMBO.csv is the last file loaded; its rows hold the list entries keyed by
            ' type and field number.
            Dim cReaderListCombo As New System.IO.StreamReader(cFichExt_ListCombo, System.Text.Encoding.Default)
            cLinea = cReaderListCombo.ReadLine()
            While String.IsNullOrEmpty(cLinea) = False
                listaDatos = LineaCsvToArray(";"c, cLinea)
                'ahora escribimos los datos en la tabla de la PDA:
                EscribeDatosCliente(listaDatos, "EXT_LISTCOMBO")
                cLinea = cReaderListCombo.ReadLine()
            End While

            ' The completion message appears before the readers below are closed, so the CSV files
            ' stay open while the user is looking at it.
            MsgBox("Proceso finalizado")
            ' The readers are closed only on this success path; when an exception jumps to the
            ' Catch, none of these Close calls runs.
            cReader.Close()
            cReaderSucursal.Close()
            cReaderExtintores.Close()
            cReaderRemesasCli.Close()
            cReaderRemesasExt.Close()
            cReaderPlanIncidencias.Close()
            cReaderPlanSecIncidencias.Close()
            cReaderRespuesta.Close()
            cReaderEficacia.Close()
            cReaderAgentGrupo.Close()
            cReaderTipos.Close()
            cReaderMarcas.Close()
            cReaderConfiguracion.Close()
            cReaderListCombo.Close()


        Catch ex As Exception
            ' Each row is committed on its own connection with no enclosing transaction, and
            ' BorrarDatos has already emptied every table. After a failure, the tables loaded
            ' before the named one keep their rows, the named table holds whatever rows were
            ' inserted before the error, and all later tables stay empty.
            MsgBox("Ha ocurrido un error al trasvasar datos a la PDA en la tabla " & cTabla & ". " & vbCr & vbCr & "Error: '" & ex.Message & "'")

        End Try
    End Sub


    ''' <summary>
    ''' Inserts one CSV row into the table chosen by cTipo. It builds a literal INSERT by
    ''' concatenation: fields are placed by position, numeric columns go in bare and text or date
    ''' columns go inside single quotes. A line with too few fields throws IndexOutOfRangeException,
    ''' which reaches the handler in TrasvasePDA; extra fields are ignored.
    ''' </summary>
    Sub EscribeDatosCliente(ByVal aListaDatos As Array, ByVal cTipo As String)
        Dim cConexion As SqlCeConnection
        ' The database folder is read from argument 3 on every call, so it must be present for the
        ' whole load, not just at startup.
        Dim cDirTrabajoPDA As String = Environment.GetCommandLineArgs(3)
        Dim cSQL As String
        Dim nRegistros As Integer
        Dim cFechaBloqueo As String
        Dim cFechaOrden As String
        Dim cFPruebaPrimera As String
        Dim cFPruebaUltima As String
        Dim cFUltVerificacion As String
        Dim cFechaUltimaRecarga As String
        Dim cFechaRealizado As String
        Dim cFVencim_1 As String
        Dim cFVencim_5 As String
        Dim cFVencim_20 As String
        Dim cComando As SqlCeCommand
        Dim cFechaTaller As String
        Dim cFechaVencRecarga As String
        ' Every tag TrasvasePDA passes has a matching Case here; a new table needs both a Case and
        ' a matching block in TrasvasePDA.
        Select Case cTipo
            Case "Clientes"
                ' Date fields arrive without a time, so " 0:00:00" is appended to give the column
                ' a date at midnight. An empty field becomes just " 0:00:00".
                cFechaBloqueo = aListaDatos(17) + " 0:00:00"
                ' Only field 0 (ID_Cliente) is inserted unquoted; fields 1 to 25 all go in as
                ' quoted text, with field 17 replaced by the date built above. A line therefore
                ' needs at least 26 fields.
                cSQL = "INSERT INTO CLIENTES (ID_Cliente,Codigo,CIF_NIF,NombreComercial,NombreFiscal, Provincia, " _
                   & "Codigo_Postal, Poblacion, Direccion, Telefonos, Fax, Movil, Persona_Contacto, Observaciones,Horario, " _
                   & "Bloqueado, MotivoBloqueo, FechaBloqueo, Email, Web, Dia_Cierre, Zona, Numero, Piso, Puerta, Actualizado) " _
                   & "VALUES (" _
                   & aListaDatos(0) & ",'" _
                   & aListaDatos(1) & "', '" _
                   & aListaDatos(2) & "', '" _
                   & aListaDatos(3) & "', '" _
                   & aListaDatos(4) & "', '" _
                   & aListaDatos(5) & "', '" _
                   & aListaDatos(6) & "', '" _
                   & aListaDatos(7) & "', '" _
                   & aListaDatos(8) & "', '" _
                   & aListaDatos(9) & "', '" _
                   & aListaDatos(10) & "', '" _
                   & aListaDatos(11) & "', '" _
                   & aListaDatos(12) & "', '" _
                   & aListaDatos(13) & "', '" _
                   & aListaDatos(14) & "', '" _
                   & aListaDatos(15) & "', '" _
                   & aListaDatos(16) & "', '" _
                   & cFechaBloqueo & "', '" _
                   & aListaDatos(18) & "', '" _
                   & aListaDatos(19) & "', '" _
                   & aListaDatos(20) & "', '" _
                   & aListaDatos(21) & "', '" _
                   & aListaDatos(22) & "', '" _
                   & aListaDatos(23) & "', '" _
                   & aListaDatos(24) & "', '" _
                   & aListaDatos(25) & "')"

            Case "SucursalCli"
                ' Field 19 is the blocking date; fields 0 and 1 (branch and client identifiers)
                ' are the unquoted numeric values.
                cFechaBloqueo = aListaDatos(19) + " 0:00:00"
                ' The column list has 23 entries matched by fields 0 to 22 in order, so the branch
                ' CSV must keep exactly this column sequence.
                cSQL = "INSERT INTO SucursalCli (ID_Sucursal, ID_Cliente, Nombre, Codigo, Poblacion, Provincia, " _
                    & "Codigo_Postal, Telefonos,Fax, Movil, Direccion, Ruta, Numero, Piso, Puerta, Persona_Contacto, " _
                    & "CIF_NIF, E_mail, Bloqueado, FechaBloqueo, MotivoBloqueo, Observaciones, SucCentral) " _
                    & "VALUES (" _
                    & aListaDatos(0) & "," _
                    & aListaDatos(1) & ", '" _
                    & aListaDatos(2) & "', '" _
                    & aListaDatos(3) & "', '" _
                    & aListaDatos(4) & "', '" _
                    & aListaDatos(5) & "', '" _
                    & aListaDatos(6) & "', '" _
                    & aListaDatos(7) & "', '" _
                    & aListaDatos(8) & "', '" _
                    & aListaDatos(9) & "', '" _
                    & aListaDatos(10) & "', '" _
                    & aListaDatos(11) & "', '" _
                    & aListaDatos(12) & "', '" _
                    & aListaDatos(13) & "', '" _
                    & aListaDatos(14) & "', '" _
                    & aListaDatos(15) & "', '" _
                    & aListaDatos(16) & "', '" _
                    & aListaDatos(17) & "', '" _
                    & aListaDatos(18) & "', '" _
                    & cFechaBloqueo & "', '" _
                    & aListaDatos(20) & "', '" _
                    & aListaDatos(21) & "', '" _
                    & aListaDatos(22) & "')"

            Case "Extintores"
                ' Eight date fields get the midnight time appended: positions 7 to 11, 19, 24 and
                ' 25, which map to the test, expiry, verification and recharge date columns.
                cFPruebaPrimera = aListaDatos(7) + " 0:00:00"
                cFPruebaUltima = aListaDatos(8) + " 0:00:00"
                cFVencim_1 = aListaDatos(9) + " 0:00:00"
                cFVencim_5 = aListaDatos(10) + " 0:00:00"
                cFVencim_20 = aListaDatos(11) + " 0:00:00"
                cFUltVerificacion = aListaDatos(19) + " 0:00:00"
                cFechaUltimaRecarga = aListaDatos(24) + " 0:00:00"
                cFechaVencRecarga = aListaDatos(25) + " 0:00:00"
                ' Unquoted numeric values sit at positions 0, 1, 2, 6, 17 and 29 (identifiers,
                ' capacity, brand identifier and equipment number); all others are quoted. Fields
                ' 0 to 44 are used, so a line needs 45 fields.
                cSQL = "INSERT INTO EXTINTORES (ID_Extintor,ID_Cliente,ID_Sucursal,CodSucursal,Cliente, NumPlaca, " _
                    & "Capacidad, FPruebaPrimera, FPruebaUltima, FVencim_1a, FVencim_5a, FVencim_20a, Ruta, " _
                    & "Gaspropelente,Contrasena, Cod_Marca, Marca, ID_Marca, TipoExt, FUltVerificacion, " _
                    & "Uso, OtroUso, AgenteExtintor, Cod_AgenteExt, FUltRecarga,FVencRecarga, " _
                    & "Eficacia, Ubicacion, Tipo, NumEquipo, ExtAutomatico, Observaciones, " _
                    & "Cod_Cliente, Campo1, Campo2, Campo3, Campo4, Campo5, Campo6, Campo7, Campo8, " _
                    & "Campo9, Campo10, Campo11, Campo12 ) " _
                    & "VALUES (" _
                    & aListaDatos(0) & "," _
                    & aListaDatos(1) & ", " _
                    & aListaDatos(2) & ", '" _
                    & aListaDatos(3) & "', '" _
                    & aListaDatos(4) & "', '" _
                    & aListaDatos(5) & "', " _
                    & aListaDatos(6) & ", '" _
                    & cFPruebaPrimera & "', '" _
                    & cFPruebaUltima & "', '" _
                    & cFVencim_1 & "', '" _
                    & cFVencim_5 & "', '" _
                    & cFVencim_20 & "', '" _
                    & aListaDatos(12) & "', '" _
                    & aListaDatos(13) & "', '" _
                    & aListaDatos(14) & "', '" _
                    & aListaDatos(15) & "', '" _
                    & aListaDatos(16) & "', " _
                    & aListaDatos(17) & ", '" _
                    & aListaDatos(18) & "', '" _
                    & cFUltVerificacion & "', '" _
                    & aListaDatos(20) & "', '" _
                    & aListaDatos(21) & "', '" _
                    & aListaDatos(22) & "', '" _
                    & aListaDatos(23) & "', '" _
                    & cFechaUltimaRecarga & "', '" _
                    & cFechaVencRecarga & "', '" _
                    & aListaDatos(26) & "', '" _
                    & aListaDatos(27) & "', '" _
                    & aListaDatos(28) & "', " _
                    & aListaDatos(29) & ", '" _
                    & aListaDatos(30) & "', '" _
                    & aListaDatos(31) & "', '" _
                    & aListaDatos(32) & "','" _
                    & aListaDatos(33) & "', '" _
                    & aListaDatos(34) & "', '" _
                    & aListaDatos(35) & "', '" _
                    & aListaDatos(36) & "', '" _
                    & aListaDatos(37) & "', '" _
                    & aListaDatos(38) & "', '" _
                    & aListaDatos(39) & "', '" _
                    & aListaDatos(40) & "', '" _
                    & aListaDatos(41) & "', '" _
                    & aListaDatos(42) & "', '" _
                    & aListaDatos(43) & "', '" _
                    & aListaDatos(44) & "')"

            Case "RemesaCli"
                ' Fields 14 and 16 are the order date and completion date, both given the midnight
                ' time.
                cFechaOrden = aListaDatos(14) + " 0:00:00"
                cFechaRealizado = aListaDatos(16) + " 0:00:00"
                Dim mImporte As Decimal = 0
                ' Assigning the text field to a Decimal uses Visual Basic's conversion with the
                ' current culture, so under a comma-decimal culture "12,50" becomes 12.5; a
                ' non-numeric field throws InvalidCastException.
                mImporte = aListaDatos(18)
                ' Str always writes a period as the decimal separator and prefixes positive
                ' numbers with a space, so 12.5 goes into the SQL as " 12.5" whatever the culture.
                ' Other unquoted values are fields 0 to 3, 7, 12 and 20; 23 fields are needed.
                cSQL = "INSERT INTO REMESASCLIENTES (ID_RemesaCliente, ID_Remesa, ID_Cliente,ID_Sucursal,Cod_Cliente," _
                    & "Cliente, Ruta, ID_Empleado, Cod_Empleado, Empleado, CodSucursal, UsoExtintor, OrdenTrabajo, " _
                    & "EstadoOrden, Fecha_Orden,Observaciones, Fecha_Realizado, Periodo, nImporte, Situacion, " _
                    & "ID_Operario2, Cod_Operario2, Operario2 )" _
                    & "VALUES (" _
                    & aListaDatos(0) & "," _
                    & aListaDatos(1) & ", " _
                    & aListaDatos(2) & ", " _
                    & aListaDatos(3) & ", '" _
                    & aListaDatos(4) & "', '" _
                    & aListaDatos(5) & "', '" _
                    & aListaDatos(6) & "', " _
                    & aListaDatos(7) & ", '" _
                    & aListaDatos(8) & "', '" _
                    & aListaDatos(9) & "', '" _
                    & aListaDatos(10) & "', '" _
                    & aListaDatos(11) & "', " _
                    & aListaDatos(12) & ", '" _
                    & aListaDatos(13) & "', '" _
                    & cFechaOrden & "', '" _
                    & aListaDatos(15) & "', '" _
                    & cFechaRealizado & "', '" _
                    & aListaDatos(17) & "', " _
                    & Str(mImporte) & ", '" _
                    & aListaDatos(19) & "', " _
                    & aListaDatos(20) & ", '" _
                    & aListaDatos(21) & "', '" _
                    & aListaDatos(22) & "')"

            Case "RemesaExt"
                ' Seven dates get midnight appended: fields 4 to 8, the workshop date at 19 and
                ' the last recharge at 28.
                cFPruebaPrimera = aListaDatos(4) + " 0:00:00"
                cFPruebaUltima = aListaDatos(5) + " 0:00:00"
                cFVencim_1 = aListaDatos(6) + " 0:00:00"
                cFVencim_5 = aListaDatos(7) + " 0:00:00"
                cFVencim_20 = aListaDatos(8) + " 0:00:00"
                cFechaTaller = aListaDatos(19) + " 0:00:00"
                cFechaUltimaRecarga = aListaDatos(28) + " 0:00:00"
                ' Numeric values at positions 0, 1, 2, 9, 12, 26 and 32 go in unquoted; position
                ' 32 fills ID_RemExt, so a line needs 33 fields.
                cSQL = "INSERT INTO REM_EXTINTORES (ID_RemesaCliente, ID_Extintor, ID_Cliente, NumPlaca, " _
                    & "FPruebaPrimera," _
                    & "FPruebaUltima, FVencim_1a, FVencim_5a, FVencim_20a, ID_Sucursal, " _
                    & "CodSucursal, Cliente, Capacidad,UsoExtintor, GasPropelente, Contrasena, " _
                    & "Eficacia, Cod_Marca, Marca, F_Taller, AgenteExtintor, lVerificacion,lRecarga, " _
                    & "lPpresion, TipoPrueba, Ubicacion,NumEquipo, ExtAutomatico, FUltimaRecarga, " _
                    & "lRecargaPeriodica, TipoMaterial, Observaciones, ID_RemExt) " _
                    & "VALUES (" _
                    & aListaDatos(0) & "," _
                    & aListaDatos(1) & ", " _
                    & aListaDatos(2) & ", '" _
                    & aListaDatos(3) & "', '" _
                    & cFPruebaPrimera & "', '" _
                    & cFPruebaUltima & "', '" _
                    & cFVencim_1 & "', '" _
                    & cFVencim_5 & "', '" _
                    & cFVencim_20 & "', " _
                    & aListaDatos(9) & ", '" _
                    & aListaDatos(10) & "', '" _
                    & aListaDatos(11) & "', " _
                    & aListaDatos(12) & ", '" _
                    & aListaDatos(13) & "', '" _
                    & aListaDatos(14) & "', '" _
                    & aListaDatos(15) & "', '" _
                    & aListaDatos(16) & "', '" _
                    & aListaDatos(17) & "' , '" _
                    & aListaDatos(18) & "', '" _
                    & cFechaTaller & "', '" _
                    & aListaDatos(20) & "', '" _
                    & aListaDatos(21) & "', '" _
                    & aListaDatos(22) & "', '" _
                    & aListaDatos(23) & "', '" _
                    & aListaDatos(24) & "', '" _
                    & aListaDatos(25) & "'," _
                    & aListaDatos(26) & ",'" _
                    & aListaDatos(27) & "' , '" _
                    & cFechaUltimaRecarga & "', '" _
                    & aListaDatos(29) & "' , '" _
                    & aListaDatos(30) & "' , '" _
                    & aListaDatos(31) & "' , " _
                    & aListaDatos(32) & ")"

            Case "Inciden"
                Dim cFecha As String
                ' Field 12 is the incident date and is the only value given a time.
                cFecha = aListaDatos(12) + " 0:00:00"
                ' Unquoted positions are 0, 1, 2, 3, 5, 6 and 8 (the identifier columns);
                ' positions 4, 7 and 9 to 13 are quoted, giving 14 fields per line.
                cSQL = "INSERT INTO EXT_INCIDENCIAS (ID_Incidencia, ID_RemesaCliente, ID_Cliente, ID_Extintor," _
                & "NumPlaca, ID_TipoExt, ID_Comprobacion, Cod_Comprobacion, " _
                & " ID_Respuesta, Cod_Respuesta,Respuesta, Prioridad, Fecha, Observaciones" _
                & " )VALUES (" _
                & aListaDatos(0) & "," _
                & aListaDatos(1) & ", " _
                & aListaDatos(2) & ", " _
                & aListaDatos(3) & ", '" _
                & aListaDatos(4) & "', " _
                & aListaDatos(5) & ", " _
                & aListaDatos(6) & ", '" _
                & aListaDatos(7) & "', " _
                & aListaDatos(8) & ", '" _
                & aListaDatos(9) & "', '" _
                & aListaDatos(10) & "', '" _
                & aListaDatos(11) & "', '" _
                & cFecha & "', '" _
                & aListaDatos(13) & "')"

            Case "PlanInciden"
                ' Six fields: identifiers at 0 and 1, code and text at 2 and 3 as quoted text, and
                ' type and sort order at 4 and 5 unquoted.
                cSQL = "INSERT INTO EXT_PLAN_INCIDENCIAS (ID_Comprobacion, ID_Sec_Incidencia, Codigo, Comprobacion," _
                & "ID_Tipo, Orden )" _
                & "VALUES (" _
                & aListaDatos(0) & "," _
                & aListaDatos(1) & ", '" _
                & aListaDatos(2) & "', '" _
                & aListaDatos(3) & "', " _
                & aListaDatos(4) & ", " _
                & aListaDatos(5) & ")"

            Case "PlanSecInciden"
                ' Four fields, with only the section name at position 1 quoted.
                cSQL = "INSERT INTO EXT_PLAN_SEC_INCIDEN (ID_Sec_Incidencia, NombreSeccion, ID_Tipo, Orden" _
                & " )VALUES (" _
                & aListaDatos(0) & ",'" _
                & aListaDatos(1) & "', " _
                & aListaDatos(2) & ", " _
                & aListaDatos(3) & ")"

            Case "IncRespuesta"
                ' Both values are quoted, so the response code is stored as text rather than as a
                ' number.
                cSQL = "INSERT INTO EXT_INC_RESPUESTAS (Cod_Respuesta, Respuesta" _
                & " )VALUES ('" _
                & aListaDatos(0) & "','" _
                & aListaDatos(1) & "')"

            Case "Eficacias"
                ' Three fields: two numeric identifiers followed by the efficacy text.
                cSQL = "INSERT INTO EXT_EFICACIAS (ID_Eficacia, ID_AgenteExt, Eficacia" _
                & "  )VALUES (" _
                & aListaDatos(0) & "," _
                & aListaDatos(1) & ",'" _
                & aListaDatos(2) & "')"

            Case "AgentGrupo"
                ' Five fields: agent and type identifiers unquoted, then code, agent name and
                ' propellant gas as text.
                cSQL = "INSERT INTO EXT_AGENTGRUPO (ID_AgenteExt, ID_Tipo, Cod_Agente, Agente, Gaspropelente" _
                & ")VALUES (" _
                & aListaDatos(0) & "," _
                & aListaDatos(1) & ",'" _
                & aListaDatos(2) & "','" _
                & aListaDatos(3) & "','" _
                & aListaDatos(4) & "')"
            Case "Tipos"
                ' Positions map as: 0 type identifier, 1 and 2 code and name, 3 to 14 the twelve
                ' labels, 15 to 26 the twelve field types, all quoted. Positions 27 to 38 (sizes)
                ' and 39 to 50 (decimal counts) go in unquoted, so they must be numeric and
                ' present.
                cSQL = "INSERT INTO EXT_TIPOS (ID_Tipo, CodTipo, Tipo, Etiqueta1, Etiqueta2, Etiqueta3, " _
                & "Etiqueta4, Etiqueta5, Etiqueta6, Etiqueta7, Etiqueta8, Etiqueta9, Etiqueta10, Etiqueta11, Etiqueta12, " _
                & "Tipo1, Tipo2, Tipo3, Tipo4, Tipo5, Tipo6, Tipo7, Tipo8, Tipo9, Tipo10, Tipo11, Tipo12, " _
                & "Tamanio1, Tamanio2, Tamanio3, Tamanio4, Tamanio5, Tamanio6, Tamanio7, Tamanio8, Tamanio9, Tamanio10, Tamanio11, Tamanio12, " _
                & "Decimales1, Decimales2, Decimales3, Decimales4, Decimales5, Decimales6, Decimales7, Decimales8, Decimales9, Decimales10, Decimales11, Decimales12 )" _
                & "VALUES (" _
                & aListaDatos(0) & ",'" _
                & aListaDatos(1) & "','" _
                & aListaDatos(2) & "','" _
                & aListaDatos(3) & "','" _
                & aListaDatos(4) & "','" _
                & aListaDatos(5) & "','" _
                & aListaDatos(6) & "','" _
                & aListaDatos(7) & "','" _
                & aListaDatos(8) & "','" _
                & aListaDatos(9) & "','" _
                & aListaDatos(10) & "','" _
                & aListaDatos(11) & "','" _
                & aListaDatos(12) & "','" _
                & aListaDatos(13) & "','" _
                & aListaDatos(14) & "','" _
                & aListaDatos(15) & "','" _
                & aListaDatos(16) & "','" _
                & aListaDatos(17) & "','" _
                & aListaDatos(18) & "','" _
                & aListaDatos(19) & "','" _
                & aListaDatos(20) & "','" _
                & aListaDatos(21) & "','" _
                & aListaDatos(22) & "','" _
                & aListaDatos(23) & "','" _
                & aListaDatos(24) & "','" _
                & aListaDatos(25) & "','" _
                & aListaDatos(26) & "', " _
                & aListaDatos(27) & ", " _
                & aListaDatos(28) & ", " _
                & aListaDatos(29) & ", " _
                & aListaDatos(30) & ", " _
                & aListaDatos(31) & ", " _
                & aListaDatos(32) & ", " _
                & aListaDatos(33) & ", " _
                & aListaDatos(34) & ", " _
                & aListaDatos(35) & ", " _
                & aListaDatos(36) & ", " _
                & aListaDatos(37) & ", " _
                & aListaDatos(38) & ", " _
                & aListaDatos(39) & ", " _
                & aListaDatos(40) & ", " _
                & aListaDatos(41) & ", " _
                & aListaDatos(42) & ", " _
                & aListaDatos(43) & ", " _
                & aListaDatos(44) & ", " _
                & aListaDatos(45) & ", " _
                & aListaDatos(46) & ", " _
                & aListaDatos(47) & ", " _
                & aListaDatos(48) & ", " _
                & aListaDatos(49) & ", " _
                & aListaDatos(50) & " )"

            Case "Marcas"
                ' Three fields: numeric identifier, then code and name as text.
                cSQL = "INSERT INTO MARCAS (ID_Marca, Codigo, Marca )" _
                & "VALUES (" _
                & aListaDatos(0) & ",'" _
                & aListaDatos(1) & "','" _
                & aListaDatos(2) & "')"

            Case "Configuracion"
                ' All eleven fields are quoted text, including the last one, which fills the
                ' Imagen column.
                cSQL = "INSERT INTO CONFIGURACION (Nombre_Fiscal, Nombre_Comercial, Direccion, Telefonos, " _
                & "Fax, E_mail, Poblacion, Provincia, Codigo_postal, CIF_NIF, Imagen" _
                & ")VALUES ('" _
                & aListaDatos(0) & "','" _
                & aListaDatos(1) & "','" _
                & aListaDatos(2) & "','" _
                & aListaDatos(3) & "','" _
                & aListaDatos(4) & "','" _
                & aListaDatos(5) & "','" _
                & aListaDatos(6) & "','" _
                & aListaDatos(7) & "','" _
                & aListaDatos(8) & "','" _
                & aListaDatos(9) & "','" _
                & aListaDatos(10) & "')"


            Case "EXT_LISTCOMBO"
                ' NumCampo at position 2 is inserted as quoted text, while the two identifiers
                ' before it are bare numbers.
                cSQL = "INSERT INTO EXT_LISTCOMBO (ID_Ext_ListCombo, ID_Tipo, NumCampo, Texto )" _
                & "VALUES (" _
                & aListaDatos(0) & "," _
                & aListaDatos(1) & ",'" _
                & aListaDatos(2) & "','" _
                & aListaDatos(3) & "')"
        End Select


        ' A new connection is opened for every row, so the database file under the argument-3
        ' folder is reopened once per CSV line.
        cConexion = New SqlCeConnection("Password= '<DB_PASSWORD>';Data source =" & cDirTrabajoPDA & "\EmpresaFire.sdf")
        cConexion.Open()
        cComando = New SqlCeCommand(cSQL, cConexion)

        ' The Finally closes the connection even when the insert fails; the exception itself still
        ' propagates to the handler in TrasvasePDA.
        Try
            nRegistros = cComando.ExecuteNonQuery()
        Finally
            cConexion.Close()
        End Try


    End Sub

    ''' <summary>
    ''' Empties the tables that EscribeDatosCliente fills, covering the same tables, so a load
    ''' starts from empty tables. All deletes share one connection.
    ''' </summary>
    Private Sub BorrarDatos()
        Dim cDirTrabajoPDA As String = Environment.GetCommandLineArgs(3)
        Dim cConexion As SqlCeConnection
        ' There is no exception handler here, so a failing open or DELETE propagates out of Main
        ' and ends the program before any CSV is read.
        cConexion = New SqlCeConnection("Password= '<DB_PASSWORD>';Data source =" & cDirTrabajoPDA & "\EmpresaFire.sdf")
        cConexion.Open()
        Dim cSQL As String
        Dim nRegistros As Integer

        ' Each DELETE takes effect as soon as it runs, with no transaction, so a failure partway
        ' leaves the earlier tables empty and the later ones untouched.
        cSQL = "DELETE FROM CLIENTES"
        Dim cComando As SqlCeCommand = New SqlCeCommand(cSQL, cConexion)
        nRegistros = cComando.ExecuteNonQuery()
        cSQL = "DELETE FROM EXTINTORES"
        Dim cComando1 As SqlCeCommand = New SqlCeCommand(cSQL, cConexion)
        nRegistros = cComando1.ExecuteNonQuery()
        cSQL = "DELETE FROM SUCURSALCLI"
        Dim cComando2 As SqlCeCommand = New SqlCeCommand(cSQL, cConexion)
        nRegistros = cComando2.ExecuteNonQuery()
        cSQL = "DELETE FROM REMESASCLIENTES"
        Dim cComando3 As SqlCeCommand = New SqlCeCommand(cSQL, cConexion)
        nRegistros = cComando3.ExecuteNonQuery()
        cSQL = "DELETE FROM REM_EXTINTORES"
        Dim cComando4 As SqlCeCommand = New SqlCeCommand(cSQL, cConexion)
        nRegistros = cComando4.ExecuteNonQuery()
        cSQL = "DELETE FROM EXT_INCIDENCIAS"
        Dim cComando5 As SqlCeCommand = New SqlCeCommand(cSQL, cConexion)
        nRegistros = cComando5.ExecuteNonQuery()
        cSQL = "DELETE FROM EXT_PLAN_INCIDENCIAS"
        Dim cComando6 As SqlCeCommand = New SqlCeCommand(cSQL, cConexion)
        nRegistros = cComando6.ExecuteNonQuery()
        cSQL = "DELETE FROM EXT_PLAN_SEC_INCIDEN"
        Dim cComando7 As SqlCeCommand = New SqlCeCommand(cSQL, cConexion)
        nRegistros = cComando7.ExecuteNonQuery()
        cSQL = "DELETE FROM EXT_INC_RESPUESTAS"
        Dim cComando8 As SqlCeCommand = New SqlCeCommand(cSQL, cConexion)
        nRegistros = cComando8.ExecuteNonQuery()
        cSQL = "DELETE FROM EXT_EFICACIAS"
        Dim cComando9 As SqlCeCommand = New SqlCeCommand(cSQL, cConexion)
        nRegistros = cComando9.ExecuteNonQuery()
        cSQL = "DELETE FROM EXT_AGENTGRUPO"
        Dim cComando10 As SqlCeCommand = New SqlCeCommand(cSQL, cConexion)
        nRegistros = cComando10.ExecuteNonQuery()
        cSQL = "DELETE FROM EXT_TIPOS"
        Dim cComando11 As SqlCeCommand = New SqlCeCommand(cSQL, cConexion)
        nRegistros = cComando11.ExecuteNonQuery()
        cSQL = "DELETE FROM MARCAS"
        Dim cComando12 As SqlCeCommand = New SqlCeCommand(cSQL, cConexion)
        nRegistros = cComando12.ExecuteNonQuery()
        cSQL = "DELETE FROM CONFIGURACION"
        Dim cComando13 As SqlCeCommand = New SqlCeCommand(cSQL, cConexion)
        nRegistros = cComando13.ExecuteNonQuery()
        cSQL = "DELETE FROM EXT_LISTCOMBO"
        Dim cComando14 As SqlCeCommand = New SqlCeCommand(cSQL, cConexion)
        nRegistros = cComando14.ExecuteNonQuery()
        ' Closing here happens only after all deletes succeed.
        cConexion.Close()


    End Sub

    ''' <summary>
    ''' Splits one CSV line into fields and prepares them for SQL literals. Quoted fields lose their
    ''' outer quotes, get doubled quotes collapsed and '|' turned back into line breaks; every field
    ''' then has apostrophes doubled. It is the reader for what ToLineaCsv writes.
    ''' </summary>
    Private Function LineaCsvToArray(ByVal caracterSeparadorCampos As Char, ByVal lineaConFormatoCsv As String) As String()
        'por defecto el caracterSeparadorCampos sera ";"
        If lineaConFormatoCsv Is Nothing Then
            Throw New ArgumentNullException("lineaConFormatoCsv", "El valor de la [matrizElementos()] es null (Nothing en Visual Basic)")
        End If
        ' TrasvasePDA stops on empty lines before calling here, so this branch returns a one-field
        ' array only for other callers.
        If lineaConFormatoCsv.Length = 0 Then
            Return New String() {String.Empty}
        End If

        'Comprobamos que el caracter que nos indican que será el
        'separador de campos, purede ser uno de los siguientes:
        Select Case caracterSeparadorCampos
            ' Only comma, pipe and semicolon are accepted; any other character falls to Case Else
            ' and throws.
            Case ","c _
              , "|"c _
              , ";"c
                'Utilizamos una expresion regular para extraer cada campo de la linea CSV,
                'indicando al patrón que coincida tantas veces como puntos y coma contenga la cadena
                'a descomponer, conseguiremos extraer cada uno de los campos de la linea
                Dim matrizResultado() As String = Nothing
                Dim regex As System.Text.RegularExpressions.Regex = Nothing
                Dim queryCoincidencias As System.Text.RegularExpressions.MatchCollection = Nothing
                Dim campo As System.Text.RegularExpressions.Match = Nothing
                Dim i As Integer = 0
                Dim campoActual As String = String.Empty

                ' The pattern only ends fields at ';', the only separator the shown callers pass.
                ' The first alternative takes a quoted field that may contain semicolons; the
                ' second takes any run without ';', including an empty one. For 12;"A;B";x this
                ' yields the matches 12; then "A;B"; then x;.
                Dim patronDecoincidencia As String = "(\s*""[^""]*""\s*;)|(\s*[^;]*\s*;)"
                Try
                    regex = New System.Text.RegularExpressions.Regex(patronDecoincidencia, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                    ' Appending the separator gives the last field a terminating ';' so it also
                    ' matches. An empty field in the middle, as in a;;b, still produces a match,
                    ' which keeps field positions stable.
                    queryCoincidencias = regex.Matches(lineaConFormatoCsv & caracterSeparadorCampos)
                    ' The array is sized to the match count, one per separator in the original
                    ' line plus one, so a line with no ';' returns a single field.
                    ReDim matrizResultado(0 To queryCoincidencias.Count - 1)
                    For Each campo In queryCoincidencias
                        ' Every match ends with the separator, so removing the last character
                        ' leaves the raw field, surrounding spaces included.
                        campoActual = campo.Value.Substring(0, campo.Length - 1) 'Quitamos el último separador
                        'Nos fijamos en si están las dobles comillas (principio y final)
                        If (campoActual.Trim.StartsWith(ControlChars.Quote, StringComparison.CurrentCulture) AndAlso campoActual.Trim.EndsWith(ControlChars.Quote, StringComparison.CurrentCulture)) Then
                            ' Only fields wrapped in quotes are trimmed; unquoted fields keep
                            ' leading and trailing spaces. A quoted field with doubled quotes but
                            ' no ';' matches through the second alternative and still lands here.
                            campoActual = campoActual.Trim 'nos cargamos espacios en blanco
                            campoActual = campoActual.Substring(1, campoActual.Length - 2) 'quitamos las comillas
                            ' Reverses the quote doubling done by ToLineaCsv, so "" inside the
                            ' field becomes a single quote character.
                            campoActual = campoActual.Replace("""""", """") 'Desobligamos a las dobles comillas
                            ' '|' inside a quoted field always comes back as a carriage-return
                            ' line feed, the inverse of the line-break replacement in ToLineaCsv.
                            campoActual = campoActual.Replace("|", ControlChars.NewLine) 'Ponemos los saltos de linea de verdad

                        End If
                        ' Applies to every field, quoted or not, so a value such as D'Or becomes
                        ' D''Or and stays valid inside the single-quoted literals built by
                        ' EscribeDatosCliente.
                        campoActual = campoActual.Replace("'", "''") 'Desobligamos a las simples comillas
                        matrizResultado(i) = campoActual
                        i += 1
                    Next
                Catch ex As Exception
                    ' On a failure the user sees the line, and the function still returns whatever
                    ' array was built so far, which may be Nothing if the failure happened before
                    ' the ReDim.
                    MsgBox("Error en la linea " & lineaConFormatoCsv & " Error:" & ex.Message)
                Finally
                    ' These assignments only reset locals; they do not affect the returned array.
                    If (regex IsNot Nothing) Then
                        regex = Nothing
                    End If
                    If (queryCoincidencias IsNot Nothing) Then
                        queryCoincidencias = Nothing
                    End If
                    If (campo IsNot Nothing) Then
                        campo = Nothing
                    End If
                    i = 0
                    patronDecoincidencia = Nothing
                    campoActual = Nothing
                End Try
                ' The returned array holds one entry per match; apostrophes are already doubled.
                Return matrizResultado

            Case Else
                ' Reached for any separator other than comma, pipe or semicolon.
                Throw New ArgumentException("El [caracterSeparadorCampos] no es valido ", "caracterSeparadorCampos")
        End Select
    End Function


    ''' <summary>
    ''' Joins values into one CSV line ending with Environment.NewLine. A value is quoted when it
    ''' contains the separator, a quote, CR, LF or a space; quotes inside it are doubled and line
    ''' breaks become '|', the form LineaCsvToArray reads back.
    ''' </summary>
    Private Function ToLineaCsv(ByVal caracterSeparadorCampos As Char, ByVal ParamArray matrizElementos() As String) As String

        ' A ParamArray argument can be Nothing only when a caller passes Nothing explicitly
        ' instead of an array.
        If matrizElementos Is Nothing Then
            Throw New ArgumentNullException("matrizElementos", "El valor de la [matrizElementos()] es null (Nothing en Visual Basic)")
        End If

        ' In Visual Basic a String compared with Nothing is also equal to an empty string, so a
        ' single empty value returns String.Empty with no newline, and a one-column row with an
        ' empty value writes nothing.
        If (matrizElementos.Length = 1) AndAlso (matrizElementos(0) = Nothing) Then
            Return String.Empty
        End If

        Select Case caracterSeparadorCampos
            Case ","c _
              , "|"c _
              , ";"c
                Dim retornoLineaCsv As String = String.Empty

                Dim cadenaActual As String = String.Empty
                Dim chrActual As Char = ControlChars.NullChar
                Dim existField As Boolean = False

                Try
                    ' The last element is detected by its upper bound, which decides whether it is
                    ' followed by the separator or by the newline.
                    For i As Integer = matrizElementos.GetLowerBound(0) To matrizElementos.GetUpperBound(0)
                        existField = False
                        cadenaActual = matrizElementos(i)
                        'Iniciamos la detección del caracter caracterSeparadorCampos
                        If (cadenaActual.IndexOf(caracterSeparadorCampos) <> -1) Then
                            ' A value containing the separator must be quoted or LineaCsvToArray
                            ' would split it into two fields.
                            existField = True
                        End If
                        'Iniciamos la detección del caracter "
                        If (cadenaActual.IndexOf(ControlChars.Quote) <> -1) Then
                            ' Each quote is doubled, so A "B" becomes A ""B"", and the value is
                            ' marked for wrapping, ending up as "A ""B""".
                            Dim cadenaModificada As String = String.Empty
                            For Each chr As Char In cadenaActual
                                cadenaModificada &= chr
                                If (chr = ControlChars.Quote) Then
                                    cadenaModificada &= ControlChars.Quote
                                End If
                            Next
                            cadenaActual = cadenaModificada
                            existField = True
                        End If
                        'Iniciamos la detección de un salto de linea
                        chrActual = ControlChars.Lf
                        ' Line feeds and carriage returns are detected separately so a value with
                        ' only one kind of break is still quoted before the breaks are replaced
                        ' below.
                        If (cadenaActual.IndexOf(chrActual) <> -1) Then
                            existField = True
                        End If
                        chrActual = ControlChars.Cr
                        If (cadenaActual.IndexOf(chrActual) <> -1) Then
                            existField = True
                        End If
                        'Iniciamos la detección de espacios en blanco
                        If (cadenaActual.IndexOf(" "c) <> -1) Then
                            ' Spaces also force quoting because LineaCsvToArray trims only quoted
                            ' fields; wrapping keeps leading and trailing spaces when the value is
                            ' read back through the trimming branch.
                            existField = True
                        End If
                        If (existField) Then
                            ' A value whose trimmed text already starts and ends with a quote is
                            ' left unwrapped.
                            If (Not (cadenaActual.Trim.StartsWith(ControlChars.Quote, StringComparison.CurrentCulture) AndAlso cadenaActual.Trim.EndsWith(ControlChars.Quote, StringComparison.CurrentCulture))) Then
                                cadenaActual = ControlChars.Quote & cadenaActual & ControlChars.Quote
                            End If
                        End If
                        'Camnbiamos los saltos de linea por pipeline "|" 
                        cadenaActual = cadenaActual.Replace(ControlChars.NewLine, "|")
                        ' CRLF was replaced first as a pair, so a Windows line break becomes one
                        ' '|' rather than two; these two lines then catch lone CR and LF
                        ' characters.
                        cadenaActual = cadenaActual.Replace(ControlChars.Cr, "|")
                        cadenaActual = cadenaActual.Replace(ControlChars.Lf, "|")
                        'Realizamos el ordenamiento del return, insertando según el caso el separador, y [ENVIROMENT.NEWLINE]
                        If (i = matrizElementos.GetUpperBound(0)) Then
                            ' Each row ends with Environment.NewLine, which is why ImportarPDA
                            ' writes the result with Write instead of WriteLine.
                            retornoLineaCsv &= cadenaActual & Environment.NewLine
                        Else
                            retornoLineaCsv &= cadenaActual & caracterSeparadorCampos
                        End If

                    Next
                Catch ex As Exception
                    ' The exception is rethrown unchanged, so callers see the original error; the
                    ' Finally only clears a local.
                    Throw
                Finally
                    cadenaActual = Nothing

                End Try

                ' For three values a, b c and x the result is a;"b c";x followed by a newline.
                Return retornoLineaCsv
            Case Else
                Throw New ArgumentException("El [caracterSeparadorCampos] no es valido ", "caracterSeparadorCampos")
        End Select
    End Function

    ''' <summary>
    ''' Exports database rows to CSV files in the folder from argument 2, reading the database in
    ''' the folder from argument 3. Six queries each select rows marked as worked on, new, changed
    ''' or removed and write them to their own file. There is no exception handler, so any failure
    ''' propagates out of Main.
    ''' </summary>
    Sub ImportarPDA()
        Dim cDirImportacionPDA As String = Environment.GetCommandLineArgs(2)
        Dim cDirTrabajoPDA As String = Environment.GetCommandLineArgs(3)
        Dim cCmdDatosB As SqlCeCommand = Nothing
        Dim cReaderDatosB As SqlCeDataReader = Nothing
        Dim cConexionB As SqlCeConnection
        ' One connection serves all six queries and is closed only at the end.
        cConexionB = New SqlCeConnection("Password= '<DB_PASSWORD>';Data source =" & cDirTrabajoPDA & "\EmpresaFire.sdf")
        cConexionB.Open()
        Dim cLinea As String
        Dim ColCount As Integer
        Dim i As Integer
        Dim row() As Object

        'Montamos WHERE para las remesas:
        Dim cFichRemPDA As String = cDirImportacionPDA & "\" & "RemesasPDA.csv"

        ' The columns are listed explicitly, so the file's field order is this list rather than
        ' the table order. Only rows with a workshop date that is not null and not equal to the
        ' fixed date literal in the WHERE clause are exported.
        cCmdDatosB = New SqlCeCommand("SELECT " _
                                    & "ID_RemesaCliente, " _
                                    & "ID_Extintor, " _
                                    & "ID_Cliente, " _
                                    & "Ubicacion, " _
                                    & "TipoPrueba, " _
                                    & "F_Taller, " _
                                    & "Observaciones, " _
                                    & "lVerificacion, " _
                                    & "lPpresion, " _
                                    & "lrecarga, " _
                                    & "ID_RemExt, " _
                                    & "NumPlaca, " _
                                    & "FPruebaPrimera, " _
                                    & "FPruebaUltima, " _
                                    & "lNuevo, " _
                                    & "FVencim_1a, " _
                                    & "FVencim_5a, " _
                                    & "FVencim_20a, " _
                                    & "ID_Sucursal, " _
                                    & "CodSucursal, " _
                                    & "Cliente, " _
                                    & "Capacidad, " _
                                    & "UsoExtintor, " _
                                    & "Gaspropelente, " _
                                    & "Contrasena, " _
                                    & "Eficacia, " _
                                    & "Cod_Marca, " _
                                    & "Marca, " _
                                    & "AgenteExtintor, " _
                                    & "NumEquipo, " _
                                    & "ExtAutomatico, " _
                                    & "FUltimaRecarga, " _
                                    & "lRecargaPeriodica, " _
                                    & "TipoMaterial " _
                                     & "FROM REM_EXTINTORES WHERE F_Taller IS NOT NULL AND F_Taller<>'01/01/1900 0:00:00'", cConexionB)

        cReaderDatosB = cCmdDatosB.ExecuteReader()
        ' Passing False overwrites any earlier file, and a query with no rows still leaves an
        ' empty file behind.
        Dim cWriterRemesas As New System.IO.StreamWriter(cFichRemPDA, False, System.Text.Encoding.Default)
        ' ReDim takes an upper bound, so a query with 6 columns gets a 7-slot array; GetValues
        ' fills 6 slots and returns 6, and the extra slot is never read.
        ReDim row(cReaderDatosB.FieldCount)
        Dim camposALeer() As String
        While cReaderDatosB.Read()
            ' ColCount equals the number of columns, so camposALeer below is sized to exactly one
            ' entry per column.
            ColCount = cReaderDatosB.GetValues(row)
            ReDim camposALeer(ColCount - 1)
            For i = 0 To ColCount - 1
                ' A database NULL arrives as DBNull, whose ToString is an empty string, so null
                ' columns become empty fields.
                camposALeer(i) = (row(i).ToString())
            Next
            cLinea = ToLineaCsv(";"c, camposALeer)
            ' ToLineaCsv already ends the line with a newline, so Write produces exactly one line
            ' per row.
            cWriterRemesas.Write(cLinea)
        End While
        cWriterRemesas.Close()
        cReaderDatosB.Close()
        cCmdDatosB.Dispose()



        'Montamos WHERE para los extintores:
        Dim cFichExtPDA As String = cDirImportacionPDA & "\" & "ExtintoresPDA.csv"

        ' Only the identifier, location, notes and plate-number columns of changed extinguishers
        ' are exported to this file.
        cCmdDatosB = New SqlCeCommand("SELECT ID_Extintor, ID_Cliente, ID_Sucursal, " _
                & " Ubicacion, Observaciones, NumPlaca FROM EXTINTORES " _
                & "WHERE Actualizado='T'", cConexionB)
        cReaderDatosB = cCmdDatosB.ExecuteReader()
        Dim cWriterExtintores As New System.IO.StreamWriter(cFichExtPDA, False, System.Text.Encoding.Default)

        ReDim row(cReaderDatosB.FieldCount)
        While cReaderDatosB.Read()
            ColCount = cReaderDatosB.GetValues(row)
            ReDim camposALeer(ColCount - 1)
            For i = 0 To ColCount - 1
                camposALeer(i) = (row(i).ToString())
            Next
            cLinea = ToLineaCsv(";"c, camposALeer)
            cWriterExtintores.Write(cLinea)
        End While
        cWriterExtintores.Close()
        cReaderDatosB.Close()
        cCmdDatosB.Dispose()

        'Montamos WHERE para las incidencias:
        Dim cFichIncPDA As String = cDirImportacionPDA & "\" & "ExtIncidenciasPDA.csv"

        ' SELECT * exports columns in table order, limited to incidents whose identifier is
        ' greater than 900000.
        cCmdDatosB = New SqlCeCommand("SELECT * FROM EXT_Incidencias WHERE ID_Incidencia>900000", cConexionB)
        cReaderDatosB = cCmdDatosB.ExecuteReader()
        Dim cWriterIncidencias As New System.IO.StreamWriter(cFichIncPDA, False, System.Text.Encoding.Default)
        ReDim row(cReaderDatosB.FieldCount)
        While cReaderDatosB.Read()
            ColCount = cReaderDatosB.GetValues(row)
            ReDim camposALeer(ColCount - 1)
            For i = 0 To ColCount - 1
                camposALeer(i) = (row(i).ToString())
            Next
            cLinea = ToLineaCsv(";"c, camposALeer)
            cWriterIncidencias.Write(cLinea)
        End While
        cWriterIncidencias.Close()
        cReaderDatosB.Close()
        cCmdDatosB.Dispose()


        'Montamos WHERE para los clientes:
        Dim cFichClientesPDA As String = cDirImportacionPDA & "\" & "Clientes.csv"

        ' Clients are exported when their code is '0' or they are flagged as updated; all columns
        ' are written in table order.
        cCmdDatosB = New SqlCeCommand("SELECT * FROM CLIENTES WHERE Codigo='0' OR Actualizado='T'", cConexionB)
        cReaderDatosB = cCmdDatosB.ExecuteReader()
        Dim cWriterClientes As New System.IO.StreamWriter(cFichClientesPDA, False, System.Text.Encoding.Default)
        ReDim row(cReaderDatosB.FieldCount)
        While cReaderDatosB.Read()
            ColCount = cReaderDatosB.GetValues(row)
            ReDim camposALeer(ColCount - 1)
            For i = 0 To ColCount - 1
                camposALeer(i) = (row(i).ToString())
            Next
            cLinea = ToLineaCsv(";"c, camposALeer)
            cWriterClientes.Write(cLinea)
        End While
        cWriterClientes.Close()
        cReaderDatosB.Close()
        cCmdDatosB.Dispose()
        cCmdDatosB = Nothing


        'Montamos WHERE para las sucursalCli:
        Dim cFichSucCliPDA As String = cDirImportacionPDA & "\" & "SucursalCli.csv"

        ' Branches are exported when flagged as new or as updated.
        cCmdDatosB = New SqlCeCommand("SELECT * FROM SucursalCli WHERE NuevaSuc='T' OR Actualizado='T'", cConexionB)
        cReaderDatosB = cCmdDatosB.ExecuteReader()
        Dim cWriterSucursales As New System.IO.StreamWriter(cFichSucCliPDA, False, System.Text.Encoding.Default)
        ReDim row(cReaderDatosB.FieldCount)
        While cReaderDatosB.Read()
            ColCount = cReaderDatosB.GetValues(row)
            ReDim camposALeer(ColCount - 1)
            For i = 0 To ColCount - 1
                camposALeer(i) = (row(i).ToString())
            Next
            cLinea = ToLineaCsv(";"c, camposALeer)
            cWriterSucursales.Write(cLinea)
        End While
        cWriterSucursales.Close()
        cReaderDatosB.Close()
        cCmdDatosB.Dispose()


        'Montamos WHERE para los extintores nuevos:
        Dim cFichNuevExt As String = cDirImportacionPDA & "\" & "NuevExtintores.csv"
        ' Any of the three flags (new, updated, removed) selects an extinguisher, so an updated
        ' extinguisher also appears in ExtintoresPDA.csv written earlier, there with fewer
        ' columns.
        cCmdDatosB = New SqlCeCommand("SELECT * FROM EXTINTORES WHERE AltaNueva='T' OR Actualizado='T' OR Baja='T'", cConexionB)
        cReaderDatosB = cCmdDatosB.ExecuteReader()
        Dim cWriterNuevExt As New System.IO.StreamWriter(cFichNuevExt, False, System.Text.Encoding.Default)
        ReDim row(cReaderDatosB.FieldCount)
        While cReaderDatosB.Read()
            ColCount = cReaderDatosB.GetValues(row)
            ReDim camposALeer(ColCount - 1)
            For i = 0 To ColCount - 1
                camposALeer(i) = (row(i).ToString())
            Next
            cLinea = ToLineaCsv(";"c, camposALeer)
            cWriterNuevExt.Write(cLinea)
        End While
        cWriterNuevExt.Close()
        cReaderDatosB.Close()
        cCmdDatosB.Dispose()
        ' The shared connection is closed only after the last file is written; an earlier
        ' exception skips this line.
        cConexionB.Close()


    End Sub

End Module
