' Extends the ComponentOne True DBGrid with validation driven by field lists, upper-casing,
' read-only locking, and relay events that a host form handles. Editing runs through the
' overridden hooks: OnBeforeColEdit, OnBeforeColUpdate and OnAfterColUpdate raise
' AntesEditarColumna, AntesActualizarColumna and DespuesActualizarColumna, and OnBeforeUpdate
' checks required fields before it raises AntesActualizarFila. The Fuerza methods run the same
' hooks with a null argument. They pass the column through c1ColumnaForzada and read the cancel
' result back from bCancelarColumnaForzada. CamposNumericos, RejillaFija and
' ColoresPredeterminados are read by the OnInit handler, so they take effect only if set before it
' runs.
Option Explicit On
Imports C1.Win.C1TrueDBGrid
Imports System.Data
Imports System.Data.Common
Imports C1.Win.C1Input
Imports System.Windows.Forms

Public Class TSRejilla
    Inherits C1TrueDBGrid
    Dim sCadenaSQL As String
    Dim sCadenaOrder As String
    ''' <summary>
    ''' Pipe-separated data field names whose values may not repeat in the table. Both the list and
    ''' the field name are wrapped in "|" before searching, so with "Codigo|Serie" the field Serie
    ''' matches and a field named Ser does not.
    ''' </summary>
    Dim sCamposUnicos As String
    Dim sCamposNoUsuales As String
    ''' <summary>
    ''' Pipe-separated data field names that OnBeforeUpdate refuses to commit as null, blank text or
    ''' numeric zero. Names are matched whole, in the same way as sCamposUnicos.
    ''' </summary>
    Dim sCamposObligatorios As String
    ''' <summary>
    ''' Pipe-separated data field names that get the shared c1Numero integer editor in OnInit. Both
    ''' sides are upper-cased, so the match ignores case.
    ''' </summary>
    Dim sCamposNumericos As String
    Dim sCamposSinEnter As String
    ''' <summary>
    ''' Either "*", which upper-cases every edited column, or text searched by plain substring for
    ''' the field name. With "NombreCliente", for example, a field named Nombre also qualifies.
    ''' </summary>
    Dim sCamposEnMayusculas As String
    Dim sRestriccionesAEliminar As String
    Dim iFilaAnterior As Integer
    Dim iColumnaAnterior As Integer
    Dim bColoresPredeterminados As Boolean
    Dim bRejillaFija As Boolean
    ''' <summary>
    ''' When assigned, its bCerrando flag makes the editing hooks return at once, and
    ''' OnBeforeColUpdate also returns when bLimpiandoPantalla is set.
    ''' </summary>
    Public clCab As clCyveZo
    Public clLin As clLineas
    Dim cmdComandoActualizar As DbCommand
    Dim cmdComandoInsertar As DbCommand
    Dim cmdComandoEliminar As DbCommand
    Dim bdConexion As DbConnection
    ''' <summary>
    ''' The column the Fuerza methods hand to the hooks, which receive Nothing as their event
    ''' argument.
    ''' </summary>
    Dim c1ColumnaForzada As C1DataColumn
    ''' <summary>
    ''' The previous value that OnBeforeColUpdate compares against and passes to
    ''' AntesActualizarColumna on the forced path. A caller of FuerzaAntesActualizar must assign it
    ''' first.
    ''' </summary>
    Public oValorAnteriorColumnaForzada As Object
    ''' <summary>
    ''' Cancel result of a forced hook call. Each Fuerza method resets it to False before calling
    ''' the hook and reads it back afterwards.
    ''' </summary>
    Dim bCancelarColumnaForzada As Boolean
    ''' <summary>
    ''' True only while EliminaLinea raises AntesEliminar and deletes the row, so handlers can tell
    ''' that deletion apart from others.
    ''' </summary>
    Dim bEliminandoLinea As Boolean
    ''' <summary>
    ''' Holds the last cancel decision made by OnBeforeColEdit or OnBeforeColUpdate, or True after a
    ''' required-field failure in OnBeforeUpdate.
    ''' </summary>
    Public bCancelarTeclaFuncion As Boolean
    ''' <summary>
    ''' The adapter and dataset most recently passed to LanzaAntesFillSchema, LanzaDespuesFillSchema
    ''' or LanzaAntesFill.
    ''' </summary>
    Dim adAdaptador As DbDataAdapter
    Dim dsDatosVentana As DataSet
    ''' <summary>
    ''' Swallows key input and blocks button clicks. bSoloLectura blocks only key input.
    ''' </summary>
    Public bImpedirModificaciones As Boolean
    Dim bSoloLectura As Boolean
    Dim bMarqueePersonalizado As Boolean
    ''' <summary>
    ''' When set, OnKeyUp switches the current column's filter operator to "like" whenever its
    ''' filter text contains "*".
    ''' </summary>
    Dim bOptimizarFiltro As Boolean
    Dim sCampoIndiceConstruyeComando As String
    Dim sDescripcionLinea As String
    Dim iPrimeraColumnaUsual As Integer
    Dim iUltimaColumnaUsual As Integer
    Dim iFilaOrigen As Integer
    Dim ifiladestino As Integer
    ''' <summary>
    ''' A non-blank field name enables drag tracking in the MouseDown handler.
    ''' </summary>
    Dim sCampoOrden As String = ""
    Dim bArrastrando As Boolean = False
    ''' <summary>
    ''' ValorAnterior and Cancelar are ByRef, so a handler can reject the edit or change the value
    ''' passed back.
    ''' </summary>
    Public Event AntesActualizarColumna(ByVal sender As Object, ByVal e As C1DataColumn, ByRef ValorAnterior As Object, ByRef Cancelar As Boolean)
    Public Event AntesEditarColumna(ByVal sender As Object, ByVal e As C1DataColumn, ByRef Cancelar As Boolean)
    Public Event DespuesActualizarColumna(ByVal sender As Object, ByVal e As C1DataColumn)
    Public Event AntesActualizarFila(ByVal sender As Object, ByRef Cancelar As Boolean)
    ''' <summary>
    ''' The four fill events pass the adapter and dataset ByRef, so handlers may replace either
    ''' object for the caller.
    ''' </summary>
    Public Event AntesFillSchema(ByRef Adaptador As DbDataAdapter, ByRef Datos As DataSet)
    Public Event DespuesFillSchema(ByRef Adaptador As DbDataAdapter, ByRef Datos As DataSet)
    Public Event AntesFill(ByRef Adaptador As DbDataAdapter, ByRef Datos As DataSet)
    Public Event DespuesFill(ByRef Adaptador As DbDataAdapter, ByRef Datos As DataSet)
    ''' <summary>
    ''' Lets a handler compute a return value from the adapter and the grid columns and write it
    ''' into ValorRetorno.
    ''' </summary>
    Public Event RetornaValorManual(ByRef Adaptador As DbDataAdapter, ByRef Columnas As C1DataColumnCollection, ByRef ValorRetorno As Object)
    Public Event AntesEliminar(ByVal sender As Object, ByRef Cancelar As Boolean)
    Public Event DespuesEliminar(ByVal sender As Object)
    ''' <summary>
    ''' Lets handlers rewrite the SELECT, FROM, ORDER and WHERE parts and the return field before a
    ''' selection query is used.
    ''' </summary>
    Public Event AntesSeleccionar(ByRef SQLSelect As String, ByRef SQLFrom As String, ByRef SQLOrder As String, ByRef SQLWhere As String, ByRef CampoRetorno As String)
    Public Event ObtieneValorEnlace(ByRef sValor As String)
    ''' <summary>
    ''' A single editor instance shared by every numeric column that OnInit configures.
    ''' </summary>
    Dim c1Numero As New C1NumericEdit

    ''' <summary>
    ''' A non-blank value makes MouseDown record whether the press landed on a cell, which starts a
    ''' drag.
    ''' </summary>
    Public Property CampoOrden() As String
        Get
            Return sCampoOrden
        End Get
        Set(ByVal value As String)
            sCampoOrden = value
        End Set
    End Property
    Public Property CampoIndiceConstruyeComando() As String
        Get
            Return sCampoIndiceConstruyeComando
        End Get
        Set(ByVal value As String)
            sCampoIndiceConstruyeComando = value
        End Set
    End Property
    Public Property SoloLectura() As Boolean
        Get
            Return bSoloLectura
        End Get
        Set(ByVal value As Boolean)
            bSoloLectura = value
        End Set
    End Property
    Public Property MarqueePersonalizado() As Boolean
        Get
            Return bMarqueePersonalizado
        End Get
        Set(ByVal value As Boolean)
            bMarqueePersonalizado = value
        End Set
    End Property
    Public Property ComandoActualizar() As DbCommand
        Get
            Return cmdComandoActualizar
        End Get
        Set(ByVal value As DbCommand)
            cmdComandoActualizar = value
        End Set
    End Property
    Public Property ComandoInsertar() As DbCommand
        Get
            Return cmdComandoInsertar
        End Get
        Set(ByVal value As DbCommand)
            cmdComandoInsertar = value
        End Set
    End Property
    Public Property ComandoEliminar() As DbCommand
        Get
            Return cmdComandoEliminar
        End Get
        Set(ByVal value As DbCommand)
            cmdComandoEliminar = value
        End Set
    End Property
    Public Property CamposNoUsuales() As String
        Get
            Return sCamposNoUsuales
        End Get
        Set(ByVal value As String)
            sCamposNoUsuales = value
        End Set
    End Property
    Public Property CamposEnMayusculas() As String
        Get
            Return sCamposEnMayusculas
        End Get
        Set(ByVal value As String)
            sCamposEnMayusculas = value
        End Set
    End Property
    Public Property CadenaSQL() As String
        Get
            Return sCadenaSQL
        End Get
        Set(ByVal value As String)
            sCadenaSQL = value
        End Set
    End Property
    Public Property CadenaOrder() As String
        Get
            Return sCadenaOrder
        End Get
        Set(ByVal value As String)
            sCadenaOrder = value
        End Set
    End Property
    Public Property CamposUnicos() As String
        Get
            Return sCamposUnicos
        End Get
        Set(ByVal value As String)
            sCamposUnicos = value
        End Set
    End Property
    Public Property CamposObligatorios() As String
        Get
            Return sCamposObligatorios
        End Get
        Set(ByVal value As String)
            sCamposObligatorios = value
        End Set
    End Property
    Public Property CamposNumericos() As String
        Get
            Return sCamposNumericos
        End Get
        Set(ByVal value As String)
            sCamposNumericos = value
        End Set
    End Property
    Public Property CamposSinEnter() As String
        Get
            Return sCamposSinEnter
        End Get
        Set(ByVal value As String)
            sCamposSinEnter = value
        End Set
    End Property
    Public Property EliminandoLinea() As Boolean
        Get
            Return bEliminandoLinea
        End Get
        Set(ByVal value As Boolean)
            bEliminandoLinea = value
        End Set
    End Property
    Public Property CancelarTeclaFuncion() As Boolean
        Get
            Return bCancelarTeclaFuncion
        End Get
        Set(ByVal value As Boolean)
            bCancelarTeclaFuncion = value
        End Set
    End Property
    Public Property OptimizarFiltro() As Boolean
        Get
            Return bOptimizarFiltro
        End Get
        Set(ByVal value As Boolean)
            bOptimizarFiltro = value
        End Set
    End Property
    Public Property ColoresPredeterminados() As Boolean
        Get
            Return bColoresPredeterminados
        End Get
        Set(ByVal value As Boolean)
            bColoresPredeterminados = value
        End Set
    End Property
    Public Property DescripcionLinea() As String
        Get
            Return sDescripcionLinea
        End Get
        Set(ByVal value As String)
            sDescripcionLinea = value
        End Set
    End Property
    Public Property PrimeraColumnaUsual() As Integer
        Get
            Return iPrimeraColumnaUsual
        End Get
        Set(ByVal value As Integer)
            iPrimeraColumnaUsual = value
        End Set
    End Property
    Public Property UltimaColumnaUsual() As Integer
        Get
            Return iUltimaColumnaUsual
        End Get
        Set(ByVal value As Integer)
            iUltimaColumnaUsual = value
        End Set
    End Property
    Public Property Conexion() As DbConnection
        Get
            Return bdConexion
        End Get
        Set(ByVal value As DbConnection)
            bdConexion = value
        End Set
    End Property
    Public Property RejillaFija() As Boolean
        Get
            Return bRejillaFija
        End Get
        Set(ByVal value As Boolean)
            bRejillaFija = value
        End Set
    End Property
    Public Property RestriccionesAEliminar() As String
        Get
            Return sRestriccionesAEliminar
        End Get
        Set(ByVal value As String)
            sRestriccionesAEliminar = value
        End Set
    End Property

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Public Property NoActualizarBD As Boolean

    ''' <summary>
    ''' Relays AntesSeleccionar. A handler exception is shown in a message box and not propagated,
    ''' so the caller continues with the strings as they stand.
    ''' </summary>
    Public Sub LanzaAntesSeleccionar(ByRef SQLSelect As String, ByRef SQLFrom As String, ByRef SQLOrder As String, ByRef SQLWhere As String, ByRef CampoRetorno As String)
        Try
            RaiseEvent AntesSeleccionar(SQLSelect, SQLFrom, SQLOrder, SQLWhere, CampoRetorno)
        Catch exc As Exception
            MsgBox(exc.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "tsrejilla LanzaAntesSeleccionar")
        End Try
    End Sub
    ''' <summary>
    ''' Relays ObtieneValorEnlace so a handler can replace sValor through ByRef. Handler errors are
    ''' shown rather than thrown.
    ''' </summary>
    Public Sub LanzaObtieneValorEnlace(ByRef sValor As String)
        Try
            RaiseEvent ObtieneValorEnlace(sValor)
        Catch exc As Exception
            MsgBox(exc.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "tsrejilla LanzaObtieneValorEnlace")
        End Try
    End Sub

    ''' <summary>
    ''' Stores the adapter and dataset before raising the event. If a handler swaps them through
    ''' ByRef, the fields still hold the objects the caller passed.
    ''' </summary>
    Public Sub LanzaAntesFillSchema(ByRef Adaptador As DbDataAdapter, ByRef Datos As DataSet)
        Try
            adAdaptador = Adaptador
            dsDatosVentana = Datos
            RaiseEvent AntesFillSchema(Adaptador, Datos)
        Catch exc As Exception
            MsgBox(exc.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "tsrejilla LanzaAntesFillSchema")
        End Try
    End Sub
    ''' <summary>
    ''' Same capture-then-raise order as LanzaAntesFillSchema, for the schema-loaded stage.
    ''' </summary>
    Public Sub LanzaDespuesFillSchema(ByRef Adaptador As DbDataAdapter, ByRef Datos As DataSet)
        Try
            adAdaptador = Adaptador
            dsDatosVentana = Datos
            RaiseEvent DespuesFillSchema(Adaptador, Datos)
        Catch exc As Exception
            MsgBox(exc.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "tsrejilla LanzaDespuesFillSchema")
        End Try
    End Sub
    ''' <summary>
    ''' Same capture-then-raise order, for the stage before the data fill.
    ''' </summary>
    Public Sub LanzaAntesFill(ByRef Adaptador As DbDataAdapter, ByRef Datos As DataSet)
        Try
            adAdaptador = Adaptador
            dsDatosVentana = Datos
            RaiseEvent AntesFill(Adaptador, Datos)
        Catch exc As Exception
            MsgBox(exc.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "tsrejilla LanzaAntesFill")
        End Try
    End Sub
    ''' <summary>
    ''' Unlike the other three fill relays, this one leaves adAdaptador and dsDatosVentana
    ''' unchanged.
    ''' </summary>
    Public Sub LanzaDespuesFill(ByRef Adaptador As DbDataAdapter, ByRef Datos As DataSet)
        Try
            RaiseEvent DespuesFill(Adaptador, Datos)
        Catch exc As Exception
            MsgBox(exc.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "tsrejilla LanzaDespuesFill")
        End Try
    End Sub
    ''' <summary>
    ''' Runs the before-update validation outside a user edit. It stores the column, clears the
    ''' cancel flag and calls OnBeforeColUpdate with Nothing so the forced branch runs. It returns
    ''' True when the uniqueness check or an AntesActualizarColumna handler cancelled. Errors are
    ''' rethrown with the original as the inner exception.
    ''' </summary>
    Public Function FuerzaAntesActualizar(ByVal Columna As C1DataColumn) As Boolean
        Try
            c1ColumnaForzada = Columna
            bCancelarColumnaForzada = False
            OnBeforeColUpdate(Nothing)
            FuerzaAntesActualizar = bCancelarColumnaForzada
        Catch exc As Exception
            Throw New Exception(exc.Message, exc)
        End Try
    End Function
    ''' <summary>
    ''' Raises DespuesActualizarColumna for a column changed in code, through OnAfterColUpdate's
    ''' forced branch.
    ''' </summary>
    Public Sub FuerzaDespuesActualizar(ByVal Columna As C1DataColumn)
        Try
            c1ColumnaForzada = Columna
            bCancelarColumnaForzada = False
            OnAfterColUpdate(Nothing)
        Catch exc As Exception
            Throw New Exception(exc.Message, exc)
        End Try
    End Sub
    ''' <summary>
    ''' Validates one column edit before the grid accepts it. The order is: upper-case the text,
    ''' skip unchanged values, reject duplicates in unique columns, then let AntesActualizarColumna
    ''' veto. Any cancel is written to e.Cancel for user edits, to bCancelarColumnaForzada for
    ''' forced calls, and also to bCancelarTeclaFuncion.
    ''' </summary>
    Protected Overrides Sub OnBeforeColUpdate(ByVal e As C1TrueDBGrid.BeforeColUpdateEventArgs)
        Dim Columna As C1DataColumn
        Dim ValorAnterior As Object
        Dim Cancelar As Boolean
        Try
            If Not IsNothing(clCab) Then
                If clCab.bCerrando Or clCab.bLimpiandoPantalla Then Exit Sub
            End If
            ' Only a DataSource whose runtime type is exactly DataSet continues. A type derived
            ' from DataSet fails the Is comparison and skips all validation.
            If Not Me.DataSource.GetType Is GetType(DataSet) Then Exit Sub
            Dim Datos As DataSet
            Datos = CType(Me.DataSource, DataSet)
            ' Upper-casing applies only to real user edits. It tries Text first and falls back to
            ' Value, and if both fail the edit proceeds unchanged.
            If Not e Is Nothing Then
                If sCamposEnMayusculas = "*" Or InStr(sCamposEnMayusculas, e.Column.DataColumn.DataField) > 0 Then 'En mayusculas
                    Try
                        e.Column.DataColumn.Text = e.Column.DataColumn.Text.ToUpper
                    Catch exc As Exception
                        Try
                            e.Column.DataColumn.Value = e.Column.DataColumn.Text.ToUpper
                        Catch exc1 As Exception
                        End Try
                    End Try
                End If
            End If
            If IsNothing(e) Then
                Columna = c1ColumnaForzada
                ValorAnterior = oValorAnteriorColumnaForzada
            Else
                Columna = e.Column.DataColumn
                ValorAnterior = e.OldValue
            End If
            ' The current row still holds the old value in the table. Searching for an unchanged
            ' value would find that row and report a false duplicate, so the uniqueness check runs
            ' only when the value differs.
            Dim bValorCambiado As Boolean = True
            If Not IsNothing(e) Then
                If e.OldValue.Equals(Columna.Value) Then bValorCambiado = False
            Else
                If oValorAnteriorColumnaForzada.Equals(Columna.Value) Then bValorCambiado = False
            End If
            If bValorCambiado And Columna.DataField <> "" Then 'Compruebo si es una columna única
                If InStr("|" & sCamposUnicos & "|", "|" & Columna.DataField & "|") > 0 Then
                    Dim dvDatos As DataView
                    If Datos.Tables(clFuncionesGenericas.Ttag(Tag, "LIN")).Columns(Columna.DataField).DataType.ToString.ToUpper = "SYSTEM.STRING" Then
                        ' String values are quoted and each single quote is doubled for the filter
                        ' expression, so O'Neil is searched as 'O''Neil'. Values of other types
                        ' are read in the user's culture and written in the invariant form the
                        ' filter reads, so "12,5" is searched as 12.5. A blank value repeats none.
                        dvDatos = clFuncionesGenericas.SeleccionaRegistros(Datos.Tables(clFuncionesGenericas.Ttag(Tag, "LIN")), Columna.DataField & " = '" & Columna.Text.Replace("'", "''") & "'")
                    ElseIf Trim(Columna.Text) <> "" Then
                        dvDatos = clFuncionesGenericas.SeleccionaRegistros(Datos.Tables(clFuncionesGenericas.Ttag(Tag, "LIN")), Columna.DataField & " = " & Convert.ToString(Convert.ChangeType(Columna.Text, Datos.Tables(clFuncionesGenericas.Ttag(Tag, "LIN")).Columns(Columna.DataField).DataType), Globalization.CultureInfo.InvariantCulture))
                    End If
                    ' On a duplicate, the cell is cleared and the edit cancelled. The method
                    ' returns before AntesActualizarColumna, so handlers never see the rejected
                    ' value.
                    If Not IsNothing(dvDatos) AndAlso dvDatos.Count > 0 Then
                        MsgBox("La columna " & Columna.Caption & " debe ser única.", MsgBoxStyle.OkOnly, "Error")
                        Columna.Value = Nothing
                        If IsNothing(e) Then
                            bCancelarColumnaForzada = True
                        Else
                            e.Cancel = True
                        End If
                        bCancelarTeclaFuncion = True
                        Exit Sub
                    End If
                End If
            End If
            ' Cancelar starts False, so the edit goes through unless a handler sets it.
            RaiseEvent AntesActualizarColumna(Me, Columna, ValorAnterior, Cancelar)
            If IsNothing(e) Then
                bCancelarColumnaForzada = Cancelar
            Else
                e.Cancel = Cancelar
            End If
            bCancelarTeclaFuncion = Cancelar
            If Cancelar Then Exit Sub
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "tsrejilla onbeforecolupdate")
        End Try
    End Sub
    ''' <summary>
    ''' Checks required columns, in column order, before a row is committed. It stops at the first
    ''' failure, so each attempt shows one message and moves the cursor to that column.
    ''' AntesActualizarFila is raised only when every required column passes.
    ''' </summary>
    Protected Overrides Sub OnBeforeUpdate(ByVal e As C1TrueDBGrid.CancelEventArgs)
        Dim col As C1DataColumn
        Try
            If Not IsNothing(clCab) Then
                If clCab.bCerrando Then Exit Sub
            End If
            ' The same exact-DataSet test as OnBeforeColUpdate applies here.
            If Not Me.DataSource.GetType Is GetType(DataSet) Then Exit Sub
            Dim Datos As DataSet
            Datos = CType(Me.DataSource, DataSet)
            For Each col In Me.Columns
                If Trim(col.DataField.ToString) <> "" Then
                    If InStr("|" & sCamposObligatorios & "|", "|" & col.DataField & "|") > 0 Then 'es una columna en la que no puede haber nulos
                        If IsDBNull(col.Value) Then
                            ' A pending new row gets the longer message because OnKeyDown drops
                            ' such a row when Escape is pressed.
                            If Not Me.AddNewMode = AddNewModeEnum.AddNewPending Then
                                MsgBox("La columna " & col.Caption & " es obligatoria.", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Atención")
                            Else
                                MsgBox("La columna " & col.Caption & " es obligatoria. Si desea cancelar la inserción de un registro pulse la tecla <Escape>.", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Atención")
                            End If
                            bCancelarTeclaFuncion = True
                            e.Cancel = True
                            ' Tab selection and focus sit in their own Try, so a layout failure
                            ' cannot undo the cancel set just above.
                            Try
                                If Me.Parent.GetType Is GetType(TabPage) Then
                                    Dim Pestanas As TabControl
                                    Dim Pestana As TabPage
                                    Pestanas = CType(Me.Parent.Parent, TabControl)
                                    Pestana = CType(Me.Parent, TabPage)
                                    Pestanas.SelectedTab = Pestana
                                End If
                                Me.Focus()
                                ' Converts the data column into its display index in split 0, the
                                ' form Me.Col expects.
                                Me.Col = Splits(0).DisplayColumns.IndexOf(Splits(0).DisplayColumns(col))
                            Catch ex As Exception
                            End Try
                            Exit Sub
                        Else
                            ' A non-null value can still count as missing. The column's type in
                            ' the table decides whether blank text or zero fails.
                            Try
                                'Y por último compruebo si es cadena y está en blanco
                                Select Case Datos.Tables(clFuncionesGenericas.Ttag(Tag, "LIN")).Columns(col.DataField.ToString).DataType.ToString.ToUpper
                                    Case "SYSTEM.STRING"
                                        ' Trim("   ") yields "", which VB string equality treats
                                        ' as equal to Nothing, so text containing only spaces
                                        ' fails.
                                        If Trim(col.Value.ToString) = Nothing Then
                                            MsgBox("La columna " & col.Caption & " es obligatoria.", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Atención")
                                            bCancelarTeclaFuncion = True
                                            e.Cancel = True
                                            Try
                                                If Me.Parent.GetType Is GetType(TabPage) Then
                                                    Dim Pestanas As TabControl
                                                    Dim Pestana As TabPage
                                                    Pestanas = CType(Me.Parent.Parent, TabControl)
                                                    Pestana = CType(Me.Parent, TabPage)
                                                    Pestanas.SelectedTab = Pestana
                                                End If
                                                Me.Focus()
                                                Me.Col = Splits(0).DisplayColumns.IndexOf(Splits(0).DisplayColumns(col))
                                            Catch ex As Exception

                                            End Try
                                            Exit Sub
                                        End If
                                    ' Zero fails for these numeric types. Types not listed, such
                                    ' as Int64, dates or Boolean, pass with any non-null value.
                                    Case "SYSTEM.INT32", "SYSTEM.INT16", "SYSTEM.DECIMAL", "SYSTEM.DOUBLE", "SYSTEM.SINGLE"
                                        If col.Value = 0 Then
                                            MsgBox("La columna " & col.Caption & " es obligatoria.", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Atención")
                                            Me.CancelarTeclaFuncion = True
                                            e.Cancel = True
                                            Try
                                                If Me.Parent.GetType Is GetType(TabPage) Then
                                                    Dim Pestanas As TabControl
                                                    Dim Pestana As TabPage
                                                    Pestanas = CType(Me.Parent.Parent, TabControl)
                                                    Pestana = CType(Me.Parent, TabPage)
                                                    Pestanas.SelectedTab = Pestana
                                                End If
                                                Me.Focus()
                                                Me.Col = Splits(0).DisplayColumns.IndexOf(Splits(0).DisplayColumns(col))
                                            Catch ex As Exception
                                            End Try
                                            Exit Sub
                                        End If
                                    Case Else
                                End Select
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                End If
            Next
            ' A cancel from the row-level handler refocuses the grid but does not set
            ' bCancelarTeclaFuncion.
            Dim Cancel As Boolean
            RaiseEvent AntesActualizarFila(Me, Cancel)
            If Cancel Then
                e.Cancel = True
                Me.Focus()
                Exit Sub
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "tsrejilla onbeforeupdate")
        End Try
    End Sub

    ''' <summary>
    ''' Picks the user-edited column, or c1ColumnaForzada on the forced path, and relays it to
    ''' DespuesActualizarColumna.
    ''' </summary>
    Protected Overrides Sub OnAfterColUpdate(ByVal e As C1TrueDBGrid.ColEventArgs)
        Dim Columna As C1DataColumn
        Try
            If Not IsNothing(clCab) Then
                If clCab.bCerrando Then Exit Sub
            End If
            If IsNothing(e) Then
                Columna = c1ColumnaForzada
            Else
                Columna = e.Column.DataColumn
            End If
            RaiseEvent DespuesActualizarColumna(Me, Columna)
        Catch exc As Exception
            MsgBox(exc.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "tsrejilla onaftercolupdate")
        End Try
    End Sub

    ''' <summary>
    ''' Shows the cell highlight only while the grid has focus. MarqueePersonalizado leaves the
    ''' host's own style alone.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> Private Sub TSRejilla_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.GotFocus
        Try
            If Not bMarqueePersonalizado Then Me.MarqueeStyle = MarqueeEnum.HighlightCell
        Catch exc As Exception
            MsgBox(exc.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "tsRejilla GotFocus")
        End Try
    End Sub
    <System.Diagnostics.DebuggerStepThrough()> Private Sub TSRejilla_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LostFocus

        Try
            ' Removes the marquee when focus leaves, matching the GotFocus handler.
            If Not bMarqueePersonalizado Then Me.MarqueeStyle = MarqueeEnum.NoMarquee
        Catch exc As Exception
            MsgBox(exc.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "tsrejilla_LostFocus")
        End Try
    End Sub
    ''' <summary>
    ''' Opens a tsDropDown editor from its cell button, but only after FuerzaAntesEditar raises
    ''' AntesEditarColumna and no handler cancels.
    ''' </summary>
    Private Sub TSRejilla_ButtonClick(ByVal sender As Object, ByVal e As C1TrueDBGrid.ColEventArgs) Handles Me.ButtonClick
        Try
            If Not IsNothing(e.Column.DataColumn.Editor) Then ' hay editor
                ' Identifies the editor by its upper-cased full type name rather than by a type
                ' test.
                If e.Column.DataColumn.Editor.GetType.ToString.ToUpper = "CYVEZO.TSDROPDOWN" Then
                    If Not FuerzaAntesEditar(e.Column.DataColumn) Then
                        Dim dd As tsDropDown
                        dd = CType(e.Column.DataColumn.Editor, tsDropDown)
                        sender.editactive = True 'Esta instrucción tengo que colocarla porque al no estar en modo edición hay veces en las que no pinta el DropDown.
                        dd.OpenDropDown()
                    End If
                End If
            End If
        Catch exc As Exception
            MsgBox(exc.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "tsrejillaButtonClick")
        End Try
    End Sub
    ''' <summary>
    ''' Skipping the base call keeps the grid from raising ButtonClick, so the dropdown handler
    ''' never runs while modifications are blocked.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> Protected Overrides Sub OnButtonClick(ByVal e As C1TrueDBGrid.ColEventArgs)
        Try
            If bImpedirModificaciones Then
                Exit Sub
            End If
            MyBase.OnButtonClick(e)
        Catch exc As Exception
            MsgBox(exc.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "tsrejilla onbuttonclick")
        End Try
    End Sub
    ''' <summary>
    ''' Marks keystrokes as handled when the grid is locked. An exception in the base handler is
    ''' also absorbed as a handled key.
    ''' </summary>
    Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Try
            If bImpedirModificaciones Or bSoloLectura Then
                e.Handled = True
                Exit Sub
            End If
            MyBase.OnKeyPress(e)
        Catch exc As Exception
            e.Handled = True
        End Try
    End Sub
    ''' <summary>
    ''' Keeps the filter operator in step with what has been typed so far.
    ''' </summary>
    Protected Overrides Sub OnKeyUp(ByVal e As System.Windows.Forms.KeyEventArgs)
        Try
            If bImpedirModificaciones Or bSoloLectura Then
                e.Handled = True
                Exit Sub
            End If
            If OptimizarFiltro Then
                ' Filter text "ab*" sets the operator to "like". Filter text "ab" resets it to the
                ' empty default.
                If InStr(Splits(0).DisplayColumns(Me.Col).DataColumn.FilterText, "*") Then
                    Splits(0).DisplayColumns(Me.Col).DataColumn.FilterOperator = "like"
                Else
                    Splits(0).DisplayColumns(Me.Col).DataColumn.FilterOperator = ""
                End If
            End If
            MyBase.OnKeyUp(e)
        Catch exc As Exception
            MsgBox(exc.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "tsrejilla onkeyup")
        End Try
    End Sub
    ''' <summary>
    ''' Deletes the current row on request from the host. It does nothing while a cell is being
    ''' edited, when there is no current row, or when split 0 has no rows.
    ''' </summary>
    Public Sub EliminaLinea()
        Dim bCancelar As Boolean
        Try
            If Me.EditActive Then
                Exit Sub
            End If
            If Me.Row < 0 Then
                Exit Sub
            End If
            If Splits(0).Rows.Count < 1 Then
                Exit Sub
            End If
            ' Only rows with no add in progress, or a pending new row, are deleted. When
            ' AddNewMode has any other value, the method does nothing.
            Select Case Me.AddNewMode
                Case AddNewModeEnum.NoAddNew, AddNewModeEnum.AddNewPending
                    EliminandoLinea = True
                    RaiseEvent AntesEliminar(Me, bCancelar)
                    If Not bCancelar Then
                        Me.Delete()
                    End If
                    ' DespuesEliminar is raised even when AntesEliminar cancelled, so handlers
                    ' must not assume a row was removed.
                    EliminandoLinea = False
                    RaiseEvent DespuesEliminar(Me)
            End Select
        Catch exc As IndexOutOfRangeException

        Catch exc As Exception
            MsgBox(exc.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "tsrejilla eliminalinea")
        End Try
    End Sub
    ''' <summary>
    ''' Blocks keys when the grid is locked, and lets Escape discard a pending new row before the
    ''' base grid sees the key.
    ''' </summary>
    Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
        Try
            If bImpedirModificaciones Or bSoloLectura Then
                e.Handled = True
                Exit Sub
            End If
            If Me.AddNewMode = AddNewModeEnum.AddNewPending Then
                Try
                    Select Case e.KeyCode
                        Case Keys.Escape
                            ' Removing the pending row here also lets the user escape from
                            ' OnBeforeUpdate's required-field loop.
                            Me.Delete()
                            e.Handled = True
                    End Select
                Catch
                End Try
            End If
            MyBase.OnKeyDown(e)
        Catch exc As Exception
            MsgBox(exc.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "tsrejilla onkeydown")
        End Try
    End Sub
    Public Event beforedelete()

    Public Event AfterDelete()
    ''' <summary>
    ''' Bridges the grid's own BeforeDelete to AntesEliminar, so host handlers can veto deletions
    ''' the grid starts itself.
    ''' </summary>
    Private Sub TSRejilla_BeforeDelete(ByVal sender As Object, ByVal e As C1TrueDBGrid.CancelEventArgs) Handles MyBase.BeforeDelete
        Dim Cancel As Boolean
        Try
            RaiseEvent AntesEliminar(Me, Cancel)
            e.Cancel = Cancel
        Catch exc As Exception
            MsgBox(exc.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "tsrejilla_BeforeDelete")
        End Try
    End Sub
    ''' <summary>
    ''' Relays the grid's AfterDelete as DespuesEliminar.
    ''' </summary>
    Private Sub TSRejilla_AfterDelete(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.AfterDelete
        Try
            RaiseEvent DespuesEliminar(Me)
        Catch exc As Exception
            MsgBox(exc.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "TsRejilla_AfterDelete")
        End Try
    End Sub

    ''' <summary>
    ''' Applies configuration once the grid initialises: numeric editors, a fixed layout, no
    ''' resizing for hidden columns, the last visible column index, and the default editing colours.
    ''' </summary>
    Private Sub TSRejilla_OnInit(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.OnInit
        Try
            ' With no numeric list assigned, c1Numero is left unconfigured and no column gets it.
            If Not IsNothing(sCamposNumericos) Then
                c1Numero.VisibleButtons = DropDownControlButtonFlags.None
                c1Numero.FormatType = C1.Win.C1Input.FormatTypeEnum.Integer
                For Each col As C1DataColumn In Me.Columns
                    If InStr("|" & sCamposNumericos.ToUpper & "|", "|" & col.DataField.ToUpper & "|") > 0 Then 'Es una columna numérica.
                        col.Editor = c1Numero
                    End If
                Next
            End If
            If bRejillaFija Then
                Me.Splits(0).AllowColMove = False
                Me.Splits(0).AllowColSelect = False
                Me.Splits(0).AllowHorizontalSizing = False
                Me.Splits(0).AllowVerticalSizing = False
                Me.Splits(0).AllowVerticalSizing = False
            End If
            For Each Col As C1DisplayColumn In Me.Splits(0).DisplayColumns
                ' Hidden columns can never be resized. With RejillaFija, no column can.
                If Not Col.Visible Or bRejillaFija Then
                    Col.AllowSizing = False
                End If
            Next
            CalculaUltimoUsual()
            ' Gives the active editor an Info-coloured background with a cyan flat border, and the
            ' highlighted row a steel-blue background.
            If bColoresPredeterminados Then
                Splits(0).EditorStyle.BackColor = Color.FromKnownColor(KnownColor.Info)
                Splits(0).EditorStyle.ForeColor = Color.FromKnownColor(KnownColor.WindowText)
                Splits(0).EditorStyle.Borders.Color = Color.Cyan
                Splits(0).EditorStyle.Borders.BorderType = C1.Win.C1TrueDBGrid.BorderTypeEnum.Flat
                Splits(0).EditorStyle.Borders.Left = 1
                Splits(0).EditorStyle.Borders.Right = 1
                Splits(0).EditorStyle.Borders.Bottom = 1
                Splits(0).EditorStyle.Borders.Top = 1
                Splits(0).HighLightRowStyle.BackColor = Color.SteelBlue
                Splits(0).HighLightRowStyle.Borders.Color = Color.Cyan
                Splits(0).HighLightRowStyle.Borders.BorderType = C1.Win.C1TrueDBGrid.BorderTypeEnum.Flat
                Splits(0).HighLightRowStyle.Borders.Left = 1
                Splits(0).HighLightRowStyle.Borders.Right = 1
                Splits(0).HighLightRowStyle.Borders.Bottom = 1
                Splits(0).HighLightRowStyle.Borders.Top = 1
            End If
        Catch exc As Exception
            MsgBox(exc.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "TsRejilla_Oninit")
        End Try
    End Sub
    ''' <summary>
    ''' Drops ObjectDisposedException and NullReferenceException from message processing. Any other
    ''' exception is shown with its stack trace instead of ending the application.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Try
            MyBase.WndProc(m)
        Catch ex As ObjectDisposedException

        Catch exc As NullReferenceException

        Catch exc As Exception
            MsgBox(exc.Message + vbCrLf + exc.StackTrace, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "tsrejilla wndProc")
        End Try
    End Sub
    ''' <summary>
    ''' Lets a handler set oValorRetorno through ByRef, using the adapter and the grid columns.
    ''' </summary>
    Public Sub LanzaRetornaValorManual(ByRef Adaptador As DbDataAdapter, ByRef Columnas As C1DataColumnCollection, ByRef oValorRetorno As Object)
        Try
            RaiseEvent RetornaValorManual(Adaptador, Columnas, oValorRetorno)
        Catch exc As Exception
            MsgBox(exc.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "tsrejilla LanzaDespuesFill")
        End Try
    End Sub
    ''' <summary>
    ''' Scans split 0 from the last display column backwards and stops at the first visible one.
    ''' With five columns where 3 and 4 are hidden, the result is 2. If no column is visible, it
    ''' stays 0.
    ''' </summary>
    Public Sub CalculaUltimoUsual()
        iUltimaColumnaUsual = 0
        For iCol As Integer = Splits(0).DisplayColumns.Count - 1 To 0 Step -1
            If Splits(0).DisplayColumns(iCol).Visible Then
                iUltimaColumnaUsual = iCol
                Exit Sub
            End If
        Next
    End Sub
    ''' <summary>
    ''' Turns a ConstraintException into a message listing CamposUnicos, with "|" replaced by ", ",
    ''' so "Codigo|Serie" reads "Codigo, Serie". Other errors, or an empty list, leave e.Handled
    ''' false for the grid's default handling.
    ''' </summary>
    Private Sub TSRejilla_Error(ByVal sender As Object, ByVal e As C1TrueDBGrid.ErrorEventArgs) Handles Me.Error
        If e.Exception.GetType Is GetType(ConstraintException) Then
            If Not IsNothing(CamposUnicos) AndAlso CamposUnicos <> "" Then
                MsgBox("No se pueden repetir el (los) campo(s) " & CamposUnicos.Replace("|", ", "), MsgBoxStyle.Exclamation, "Atención")
                e.Handled = True
            End If

        End If
    End Sub
    Private Sub TSRejilla_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        If sCampoOrden.Trim <> "" Then
            Dim Fila As Integer
            ' CellContaining writes the row under the pointer into iFilaOrigen. The column goes
            ' into a local that is not used afterwards.
            bArrastrando = CellContaining(e.X, e.Y, iFilaOrigen, Fila)
        Else
            bArrastrando = False
        End If
    End Sub
    ''' <summary>
    ''' Runs OnBeforeColEdit for a column chosen in code and returns True when an AntesEditarColumna
    ''' handler cancelled. Errors are shown and then rethrown.
    ''' </summary>
    Public Function FuerzaAntesEditar(ByVal Columna As C1DataColumn) As Boolean
        Try
            c1ColumnaForzada = Columna
            bCancelarColumnaForzada = False
            OnBeforeColEdit(Nothing)
            FuerzaAntesEditar = bCancelarColumnaForzada
        Catch exc As Exception
            MsgBox(exc.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "tsrejilla FuerzaAnteseditar")
            Throw exc
        End Try
    End Function
    ''' <summary>
    ''' Raises AntesEditarColumna for the user's column or the forced one. The handler's decision
    ''' goes to e.Cancel or bCancelarColumnaForzada, and also to bCancelarTeclaFuncion.
    ''' </summary>
    Protected Overrides Sub OnBeforeColEdit(ByVal e As C1TrueDBGrid.BeforeColEditEventArgs)
        Try
            Dim Cancelar As Boolean
            Dim Columna As C1DataColumn
            If Not IsNothing(clCab) Then
                If clCab.bCerrando Then Exit Sub
            End If
            If Not e Is Nothing Then
                Columna = e.Column.DataColumn
            Else
                Columna = c1ColumnaForzada
            End If
            RaiseEvent AntesEditarColumna(Me, Columna, Cancelar)
            If IsNothing(e) Then
                bCancelarColumnaForzada = Cancelar
            Else
                e.Cancel = Cancelar
            End If
            bCancelarTeclaFuncion = Cancelar
            If Cancelar Then Exit Sub
        Catch exc As Exception
            MsgBox(exc.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "tsrejilla onbeforecoledit")
        End Try
    End Sub
End Class
