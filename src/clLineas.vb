Imports C1.Win.C1Command
Imports MySql.Data.MySqlClient
Imports System.Data.OleDb
Imports C1.Win.C1TrueDBGrid
Imports C1.Win.C1Input
Imports System.Data.Common
''' <summary>
''' Detail-line handler for a header/detail form. It ties one grid to its lines table and to the
''' connection used for those lines.
''' </summary>
Public Class clLineas
    '
    '  Los objetos que pueden disparar eventos hay que declararlos con withevents
    '
    Friend frmFormulario
    Public WithEvents tdRejilla As TSRejilla
    Friend bdConexionLinea As DbConnection
    Public adLineas As DbDataAdapter
    Public NombreTablaLineas As String
    Public NombreTablaLineasBD As String
    Public sNombreTablaCabecera As String
    Public coComandoLinea As DbCommandBuilder
    Public sEnlaceConexion As String
    Public colCamposTraspasados As New Collection
    Public tpTabulador As TabPage
    '
    Friend WithEvents cmMenuLineas As System.Windows.Forms.ContextMenu
    Friend WithEvents miEliminaLinea As System.Windows.Forms.MenuItem
    Friend WithEvents miMoverArriba As System.Windows.Forms.MenuItem
    Friend WithEvents miMoverAbajo As System.Windows.Forms.MenuItem
    Friend WithEvents miMoverA As System.Windows.Forms.MenuItem
    '
    Public Sub New(ByVal Formulario As Form, ByRef Rejilla As C1TrueDBGrid, ByRef Conexion As DbConnection, ByVal NombreTablaCabecera As String)
        '===================================================================================================================================
        ' DESCRIPCION:Asocia una rejilla al cuadro de datos
        '
        ' ENTRADA:
        '              Formulario 
        '              Rejilla                Rejilla  del formulario
        '              Conexion               Conexion abierta a base de datos
        '              NombreTablaCabecera    Nombre de la tabla padre, en formularios cabecera detalle
        ' SALIDA:
        '       Ninguna
        '===================================================================================================================================
        Try
            ' Caso de un informe cabecera-detalle
            Me.sNombreTablaCabecera = NombreTablaCabecera
            NombreTablaLineas = clFuncionesGenericas.Ttag(Rejilla.Tag, "LIN")

            NombreTablaLineasBD = NombreTablaLineas                                     ' Supone que el nombre de la tabla bd y el grid es el mismo
            ' A non-empty LINBD entry in the tag names the database table when it differs from the
            ' grid's LIN name. An empty entry keeps the LIN name.
            If Not clFuncionesGenericas.Ttag(Rejilla.Tag, "LINBD") = "" Then               ' Si el nombre es distinto, se lo pasan en TAG
                NombreTablaLineasBD = clFuncionesGenericas.Ttag(Rejilla.Tag, "LINBD")
            End If

            frmFormulario = Formulario
            ' This must be assigned before the connection check below, which reads
            ' tdRejilla.Conexion.
            tdRejilla = Rejilla
            ' The grid's own connection takes priority. The connection passed in is used only
            ' while the grid has none.
            If IsNothing(tdRejilla.Conexion) Then                         ' Si el objeto CdDatos no esta hecho, si no ¿qué conexion abrimos¿ todavia no se sabe
                bdConexionLinea = Conexion
            Else
                bdConexionLinea = tdRejilla.Conexion
            End If

            '
            '  mantener una refencia a la linea en la rejilla
            tdRejilla.clLin = Me

            ' Cuando el grid está en un tabpage, el cfg está en el page
            tpTabulador = TryCast(tdRejilla.Parent, TabPage)

        Catch ex As Exception
            ' Any failure is shown and then swallowed, so the object still exists. Fields assigned
            ' after the failing step stay Nothing.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "cllineas new")
        End Try

    End Sub
End Class
