-- The PDA database EmpresaFire.sdf: the tables that Module1.vb fills (Trasvasar) and reads (Importar).
-- Dates are kept as the text the program writes, dd/mm/yyyy 0:00:00.
CREATE TABLE CLIENTES (ID_Cliente INTEGER, Codigo TEXT, CIF_NIF TEXT, NombreComercial TEXT, NombreFiscal TEXT,
    Provincia TEXT, Codigo_Postal TEXT, Poblacion TEXT, Direccion TEXT, Telefonos TEXT, Fax TEXT, Movil TEXT,
    Persona_Contacto TEXT, Observaciones TEXT, Horario TEXT, Bloqueado TEXT, MotivoBloqueo TEXT, FechaBloqueo TEXT,
    Email TEXT, Web TEXT, Dia_Cierre TEXT, Zona TEXT, Numero TEXT, Piso TEXT, Puerta TEXT, Actualizado TEXT);

CREATE TABLE SucursalCli (ID_Sucursal INTEGER, ID_Cliente INTEGER, Nombre TEXT, Codigo TEXT, Poblacion TEXT,
    Provincia TEXT, Codigo_Postal TEXT, Telefonos TEXT, Fax TEXT, Movil TEXT, Direccion TEXT, Ruta TEXT, Numero TEXT,
    Piso TEXT, Puerta TEXT, Persona_Contacto TEXT, CIF_NIF TEXT, E_mail TEXT, Bloqueado TEXT, FechaBloqueo TEXT,
    MotivoBloqueo TEXT, Observaciones TEXT, SucCentral TEXT, NuevaSuc TEXT, Actualizado TEXT);

CREATE TABLE EXTINTORES (ID_Extintor INTEGER, ID_Cliente INTEGER, ID_Sucursal INTEGER, CodSucursal TEXT, Cliente TEXT,
    NumPlaca TEXT, Capacidad REAL, FPruebaPrimera TEXT, FPruebaUltima TEXT, FVencim_1a TEXT, FVencim_5a TEXT,
    FVencim_20a TEXT, Ruta TEXT, Gaspropelente TEXT, Contrasena TEXT, Cod_Marca TEXT, Marca TEXT, ID_Marca INTEGER,
    TipoExt TEXT, FUltVerificacion TEXT, Uso TEXT, OtroUso TEXT, AgenteExtintor TEXT, Cod_AgenteExt TEXT,
    FUltRecarga TEXT, FVencRecarga TEXT, Eficacia TEXT, Ubicacion TEXT, Tipo TEXT, NumEquipo INTEGER,
    ExtAutomatico TEXT, Observaciones TEXT, Cod_Cliente TEXT, Campo1 TEXT, Campo2 TEXT, Campo3 TEXT, Campo4 TEXT,
    Campo5 TEXT, Campo6 TEXT, Campo7 TEXT, Campo8 TEXT, Campo9 TEXT, Campo10 TEXT, Campo11 TEXT, Campo12 TEXT,
    AltaNueva TEXT, Baja TEXT, Actualizado TEXT);

CREATE TABLE REMESASCLIENTES (ID_RemesaCliente INTEGER, ID_Remesa INTEGER, ID_Cliente INTEGER, ID_Sucursal INTEGER,
    Cod_Cliente TEXT, Cliente TEXT, Ruta TEXT, ID_Empleado INTEGER, Cod_Empleado TEXT, Empleado TEXT,
    CodSucursal TEXT, UsoExtintor TEXT, OrdenTrabajo INTEGER, EstadoOrden TEXT, Fecha_Orden TEXT, Observaciones TEXT,
    Fecha_Realizado TEXT, Periodo TEXT, nImporte REAL, Situacion TEXT, ID_Operario2 INTEGER, Cod_Operario2 TEXT,
    Operario2 TEXT);

CREATE TABLE REM_EXTINTORES (ID_RemesaCliente INTEGER, ID_Extintor INTEGER, ID_Cliente INTEGER, NumPlaca TEXT,
    FPruebaPrimera TEXT, FPruebaUltima TEXT, FVencim_1a TEXT, FVencim_5a TEXT, FVencim_20a TEXT, ID_Sucursal INTEGER,
    CodSucursal TEXT, Cliente TEXT, Capacidad REAL, UsoExtintor TEXT, GasPropelente TEXT, Contrasena TEXT,
    Eficacia TEXT, Cod_Marca TEXT, Marca TEXT, F_Taller TEXT, AgenteExtintor TEXT, lVerificacion TEXT, lRecarga TEXT,
    lPpresion TEXT, TipoPrueba TEXT, Ubicacion TEXT, NumEquipo INTEGER, ExtAutomatico TEXT, FUltimaRecarga TEXT,
    lRecargaPeriodica TEXT, TipoMaterial TEXT, Observaciones TEXT, ID_RemExt INTEGER, lNuevo TEXT);

CREATE TABLE EXT_INCIDENCIAS (ID_Incidencia INTEGER, ID_RemesaCliente INTEGER, ID_Cliente INTEGER,
    ID_Extintor INTEGER, NumPlaca TEXT, ID_TipoExt INTEGER, ID_Comprobacion INTEGER, Cod_Comprobacion TEXT,
    ID_Respuesta INTEGER, Cod_Respuesta TEXT, Respuesta TEXT, Prioridad TEXT, Fecha TEXT, Observaciones TEXT);

CREATE TABLE EXT_PLAN_INCIDENCIAS (ID_Comprobacion INTEGER, ID_Sec_Incidencia INTEGER, Codigo TEXT,
    Comprobacion TEXT, ID_Tipo INTEGER, Orden INTEGER);

CREATE TABLE EXT_PLAN_SEC_INCIDEN (ID_Sec_Incidencia INTEGER, NombreSeccion TEXT, ID_Tipo INTEGER, Orden INTEGER);

CREATE TABLE EXT_INC_RESPUESTAS (Cod_Respuesta TEXT, Respuesta TEXT);

CREATE TABLE EXT_EFICACIAS (ID_Eficacia INTEGER, ID_AgenteExt INTEGER, Eficacia TEXT);

CREATE TABLE EXT_AGENTGRUPO (ID_AgenteExt INTEGER, ID_Tipo INTEGER, Cod_Agente TEXT, Agente TEXT, Gaspropelente TEXT);

CREATE TABLE EXT_TIPOS (ID_Tipo INTEGER, CodTipo TEXT, Tipo TEXT,
    Etiqueta1 TEXT, Etiqueta2 TEXT, Etiqueta3 TEXT, Etiqueta4 TEXT, Etiqueta5 TEXT, Etiqueta6 TEXT,
    Etiqueta7 TEXT, Etiqueta8 TEXT, Etiqueta9 TEXT, Etiqueta10 TEXT, Etiqueta11 TEXT, Etiqueta12 TEXT,
    Tipo1 TEXT, Tipo2 TEXT, Tipo3 TEXT, Tipo4 TEXT, Tipo5 TEXT, Tipo6 TEXT,
    Tipo7 TEXT, Tipo8 TEXT, Tipo9 TEXT, Tipo10 TEXT, Tipo11 TEXT, Tipo12 TEXT,
    Tamanio1 INTEGER, Tamanio2 INTEGER, Tamanio3 INTEGER, Tamanio4 INTEGER, Tamanio5 INTEGER, Tamanio6 INTEGER,
    Tamanio7 INTEGER, Tamanio8 INTEGER, Tamanio9 INTEGER, Tamanio10 INTEGER, Tamanio11 INTEGER, Tamanio12 INTEGER,
    Decimales1 INTEGER, Decimales2 INTEGER, Decimales3 INTEGER, Decimales4 INTEGER, Decimales5 INTEGER,
    Decimales6 INTEGER, Decimales7 INTEGER, Decimales8 INTEGER, Decimales9 INTEGER, Decimales10 INTEGER,
    Decimales11 INTEGER, Decimales12 INTEGER);

CREATE TABLE MARCAS (ID_Marca INTEGER, Codigo TEXT, Marca TEXT);

CREATE TABLE CONFIGURACION (Nombre_Fiscal TEXT, Nombre_Comercial TEXT, Direccion TEXT, Telefonos TEXT, Fax TEXT,
    E_mail TEXT, Poblacion TEXT, Provincia TEXT, Codigo_postal TEXT, CIF_NIF TEXT, Imagen TEXT);

CREATE TABLE EXT_LISTCOMBO (ID_Ext_ListCombo INTEGER, ID_Tipo INTEGER, NumCampo TEXT, Texto TEXT);
