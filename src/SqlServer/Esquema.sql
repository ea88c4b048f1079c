CREATE TABLE Usuarios (
    IdUsuario VARCHAR(50)
);

CREATE TABLE Sucursales (
    IdSucursal INT,
    EstoyAca BIT
);

CREATE TABLE UsuariosRoles (
    IdUsuario VARCHAR(50),
    IdRol INT,
    IdSucursal INT
);

CREATE TABLE RolesFunciones (
    IdRol INT,
    IdFuncion VARCHAR(50)
);

CREATE TABLE Productos (
    IdProducto VARCHAR(50),
    Activo BIT,
    EsDeVentas BIT
);

CREATE TABLE CalidadEstadosListasControl (
    IdEstadoCalidad INT,
    NombreEstadoCalidad VARCHAR(100),
    Finalizado BIT,
    Color INT
);

CREATE TABLE CalidadListasControl (
    IdListaControl INT,
    NombreListaControl VARCHAR(100),
    Orden INT,
    ControlaProduccion BIT,
    ControlaCalidad BIT
);

CREATE TABLE CalidadListasControlRoles (
    IdListaControl INT,
    IdRol INT
);

CREATE TABLE CalidadListasControlItems (
    IdListaControlItem INT,
    NombreListaControlItem VARCHAR(200)
);

CREATE TABLE CalidadListasControlProductos (
    IdProducto VARCHAR(50),
    IdListaControl INT,
    Fecha DATETIME,
    IdUsuario VARCHAR(50),
    FecIngreso DATETIME,
    FecEgreso DATETIME,
    CincoS VARCHAR(10),
    CincoSComment VARCHAR(500),
    CincoSUsr VARCHAR(50),
    CincoSFecha DATETIME,
    CincoSC VARCHAR(10),
    CincoSCommentC VARCHAR(500),
    CincoSUsrC VARCHAR(50),
    CincoSFechaC DATETIME,
    Aplica BIT,
    IdEstadoCalidad INT,
    Observacion VARCHAR(500)
);

CREATE TABLE CalidadListasControlProductosItems (
    IdProducto VARCHAR(50),
    IdListaControl INT,
    Item INT,
    IdListaControlItem INT,
    Orden INT,
    Ok BIT,
    NoOk BIT,
    Obs BIT,
    Mat BIT,
    NA BIT,
    Observ VARCHAR(500),
    Usuario VARCHAR(50),
    FechaMod DATETIME,
    OkCalidad BIT,
    NoOkCalidad BIT,
    ObsCalidad BIT,
    MatCalidad BIT,
    NACalidad BIT,
    ObservCalidad VARCHAR(500),
    UsuarioCalidad VARCHAR(50),
    FechaModCalidad DATETIME
);

CREATE TABLE CalidadListasControlProductosProceso (
    IdProducto VARCHAR(50),
    IdListaControl INT,
    OrdenItem INT,
    CincoS VARCHAR(10),
    CincoSComment VARCHAR(500),
    CincoSUsr VARCHAR(50),
    CincoSFecha DATETIME,
    SoyCalidad BIT,
    SoyProduccion BIT,
    Procesado BIT,
    MensajeProcesado VARCHAR(1000)
);

CREATE TABLE CalidadListasControlProductosItemsProceso (
    IdProducto VARCHAR(50),
    IdListaControl INT,
    Item INT,
    OrdenItem INT,
    IdListaControlItem INT,
    Ok BIT,
    NoOk BIT,
    Obs BIT,
    Mat BIT,
    NA BIT,
    Observ VARCHAR(500),
    Orden INT,
    Usuario VARCHAR(50),
    FechaMod DATETIME,
    SoyCalidad BIT,
    SoyProduccion BIT,
    RespuestaOtraArea VARCHAR(20),
    ObservOtraArea VARCHAR(500),
    UsuarioOtraArea VARCHAR(50),
    FechaModOtraArea DATETIME,
    Procesado BIT,
    MensajeProcesado VARCHAR(1000)
);

CREATE TABLE AuditoriaCalidadListasControlProductos (
    FechaAuditoria DATETIME,
    OperacionAuditoria VARCHAR(1),
    UsuarioAuditoria VARCHAR(50),
    IdProducto VARCHAR(50),
    IdListaControl INT,
    Fecha DATETIME,
    IdUsuario VARCHAR(50),
    FecIngreso DATETIME,
    FecEgreso DATETIME,
    CincoS VARCHAR(10),
    CincoSComment VARCHAR(500),
    CincoSUsr VARCHAR(50),
    CincoSFecha DATETIME,
    CincoSC VARCHAR(10),
    CincoSCommentC VARCHAR(500),
    CincoSUsrC VARCHAR(50),
    CincoSFechaC DATETIME,
    Aplica BIT,
    IdEstadoCalidad INT,
    Observacion VARCHAR(500)
);

CREATE TABLE AuditoriaCalidadListasControlProductosItems (
    FechaAuditoria DATETIME,
    OperacionAuditoria VARCHAR(1),
    UsuarioAuditoria VARCHAR(50),
    IdProducto VARCHAR(50),
    IdListaControl INT,
    Item INT,
    IdListaControlItem INT,
    Orden INT,
    Ok BIT,
    NoOk BIT,
    Obs BIT,
    Mat BIT,
    NA BIT,
    Observ VARCHAR(500),
    Usuario VARCHAR(50),
    FechaMod DATETIME,
    OkCalidad BIT,
    NoOkCalidad BIT,
    ObsCalidad BIT,
    MatCalidad BIT,
    NACalidad BIT,
    ObservCalidad VARCHAR(500),
    UsuarioCalidad VARCHAR(50),
    FechaModCalidad DATETIME
);
