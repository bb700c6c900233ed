' Declares the fields and events of the partial class clCyveZo: a provider-neutral database
' connection, data adapter and command builder, a DataSet with a current header row, references to
' a form, a tab control and active controls, string and flag state, and public events named after
' stages of saving, deleting, validating and numbering. Option Strict Off allows late-bound calls
' on the Object-typed fields such as frmFormulario, cControlActivo and cControlAnterior.
Option Strict Off
Option Explicit On
Imports System.Data.OleDb
Imports System.Data.SqlClient

Partial Public Class clCyveZo
    ''' <summary>
    ''' Typed with the System.Data.Common base classes, so the connection, adapter and command
    ''' builder can hold either OleDb or SqlClient instances; both namespaces are imported.
    ''' </summary>
    Public bdConexion As System.Data.Common.DbConnection
    Public adCabecera As System.Data.Common.DbDataAdapter
    Private coComando As System.Data.Common.DbCommandBuilder
    ''' <summary>
    ''' String fields such as this start as Nothing, and Boolean fields start as False, until
    ''' something assigns them.
    ''' </summary>
    Private sEstado As String
    Private sColumnasSinInicializacion As String
    Private cControlActivoMDI As System.Windows.Forms.Control
    Private bMDIDesactivado As Boolean
    Private sSqlCabecera As String
    Private sNombreTablaCabecera As String
    Public dsDatos As DataSet
    Public drvDatarowView As DataRowView
    Public drCabeceraActual As DataRow
    Private sTipo As String
    Public cPestana As System.Windows.Forms.TabControl
    Private iNumeroControles As Integer
    Private bMayusculasPulsada As Boolean
    Private cControlActivo As Object
    Private cControlAnterior As Object
    ''' <summary>
    ''' DataGridCell is a structure, so this field starts as row 0, column 0 rather than Nothing.
    ''' </summary>
    Private oCeldaAnterior As System.Windows.Forms.DataGridCell
    Public frmFormulario As Object
    Private ctrlEstado As System.Windows.Forms.Control
    Private sCampoIndice As String
    Private sCampoAutonumericoTraspasado As String
    Private bFPulsada As Boolean
    Public bPeticionNuevo As Boolean
    Private sCampoSiguiente As String
    Private sCampoSiguienteSerie As String
    Private sCampoSiguienteEspecial As String
    Private sVentanaSerie As String
    Private sNombreVentanas As String
    Private bPrimeraVezActivado As Boolean
    Private bAplicacionSinBusqueda As Boolean
    Public bLimpiandoPantalla As Boolean
    Friend bCerrando As Boolean
    Private sVentanasInicializadas As String
    Private bUtilizarConstruyeComando As Boolean

    ''' <summary>
    ''' Handlers attach with AddHandler or WithEvents; raising an event with no subscribers does
    ''' nothing.
    ''' </summary>
    Public Event AntesFPulsado As AntesFPulsadoEventHandler
    Public Event DespuesFPulsado As DespuesFPulsadoEventHandler
    Public Event AntesDeComprobarObligatorios As AntesDeComprobarObligatoriosEventHandler
    Public Event AntesDeAlmacenarCabecera As AntesDeAlmacenarCabeceraEventHandler
    Public Event DespuesDeAlmacenarCabecera As DespuesDeAlmacenarCabeceraEventHandler
    Public Event AntesDeAlmacenarLineas As AntesDeAlmacenarLineasEventHandler
    Public Event DespuesDeAlmacenarLineas As DespuesDeAlmacenarLineasEventHandler
    Public Event AntesDeEliminar As AntesDeEliminarEventHandler
    Public Event DespuesDeAlmacenar As DespuesDeAlmacenarEventHandler
    Public Event NuevoSiguienteEspecial As NuevoSiguienteEspecialEventHandler
    Public Event NuevoSiguienteSerie As NuevoSiguienteSerieEventHandler
    Public Event PrefijoSiguienteEspecial As PrefijoSiguienteEspecialEventHandler
    Public Event AntesAlmacenarSiguienteEspecial As AntesAlmacenarSiguienteEspecialEventHandler
    Public Event AntesAlmacenarSiguienteSerie As AntesAlmacenarSiguienteSerieEventHandler
    Public Event AntesValidarControl As AntesValidarControlEventHandler
    Public Event DespuesAsignarValor As DespuesAsignarValorEventHandler
    Public Event TextChanged As TextChangedEventHandler
    Public Event EstadoCambiado As EstadoCambiadoEventHandler
    Public Event InicializaVentanas As InicializaVentanasEventHandler
    Public Event SeleccionEspecial As SeleccionEspecialEventHandler

End Class
