' Stand-in for ComponentOne's C1.Win.C1TrueDBGrid, which no registry serves here. A data grid
' built on the WinForms DataGridView, with only the members that cyvezo and its host forms call.
Imports System.ComponentModel

Namespace C1.Win.C1TrueDBGrid

    Public Enum AddNewModeEnum
        NoAddNew
        AddNewCurrent
        AddNewPending
    End Enum

    Public Enum MarqueeEnum
        DottedCellBorder
        SolidCellBorder
        HighlightCell
        HighlightRow
        HighlightRowRaiseCell
        NoMarquee
        FloatingEditor
    End Enum

    Public Enum BorderTypeEnum
        None
        Flat
        Raised
        Inset
    End Enum

    Public Class GridBorder
        Public Property Color As Color = Color.Empty
        Public Property BorderType As BorderTypeEnum = BorderTypeEnum.None
        Public Property Left As Integer
        Public Property Right As Integer
        Public Property Top As Integer
        Public Property Bottom As Integer
    End Class

    Public Class Style
        Public Property BackColor As Color = Color.Empty
        Public Property ForeColor As Color = Color.Empty
        ''' <summary>
        ''' Only stored in this stub: no code here draws these borders, whereas the ComponentOne
        ''' grid paints the borders a style sets.
        ''' </summary>
        Public ReadOnly Property Borders As New GridBorder
    End Class

    ''' <summary>A field of the bound table shown by the grid, with the current row's value.</summary>
    Public Class C1DataColumn
        Friend Grid As C1TrueDBGrid
        Friend ReadOnly Columna As New DataGridViewTextBoxColumn
        Private sFilterText As String = ""
        Private sFilterOperator As String = ""

        Public Property DefaultValue As Object
        Public Property Editor As Control

        Public Property DataField As String
            Get
                Return Columna.DataPropertyName
            End Get
            Set(ByVal v As String)
                Columna.DataPropertyName = v
                Columna.Name = v
            End Set
        End Property

        Public Property Caption As String
            Get
                Return Columna.HeaderText
            End Get
            Set(ByVal v As String)
                Columna.HeaderText = v
            End Set
        End Property

        Public Property DataWidth As Integer
            Get
                Return Columna.MaxInputLength
            End Get
            Set(ByVal v As Integer)
                Columna.MaxInputLength = If(v > 0, v, 32767)
            End Set
        End Property

        Private ReadOnly Property Editando As Boolean
            Get
                Return Grid IsNot Nothing AndAlso Grid.IsCurrentCellInEditMode AndAlso Grid.CurrentCell.ColumnIndex = Columna.Index AndAlso Grid.EditingControl IsNot Nothing
            End Get
        End Property

        Public Property Value As Object
            Get
                If Editando Then Return Grid.EditingControl.Text
                If Grid Is Nothing OrElse Grid.CurrentRow Is Nothing Then Return DBNull.Value
                Dim v As Object = Grid.CurrentRow.Cells(Columna.Index).Value
                Return If(v Is Nothing, DBNull.Value, v)
            End Get
            Set(ByVal v As Object)
                If Editando Then
                    Grid.EditingControl.Text = If(v Is Nothing OrElse IsDBNull(v), "", v.ToString)
                    Grid.NotifyCurrentCellDirty(True)
                ElseIf Grid IsNot Nothing AndAlso Grid.CurrentRow IsNot Nothing Then
                    ' Outside an edit the value waits in the row's edit until the row is updated.
                    Dim drv As DataRowView = TryCast(Grid.CurrentRow.DataBoundItem, DataRowView)
                    If drv Is Nothing Then
                        Grid.CurrentRow.Cells(Columna.Index).Value = If(v Is Nothing, DBNull.Value, v)
                    Else
                        drv.BeginEdit()
                        drv(DataField) = If(v Is Nothing, DBNull.Value, v)
                        Grid.InvalidateRow(Grid.CurrentRow.Index)
                    End If
                End If
            End Set
        End Property

        Public Property Text As String
            Get
                Dim v As Object = Value
                Return If(IsDBNull(v), "", v.ToString)
            End Get
            Set(ByVal v As String)
                Value = v
            End Set
        End Property

        Public Property FilterText As String
            Get
                Return sFilterText
            End Get
            Set(ByVal v As String)
                sFilterText = If(v, "")
                If Grid IsNot Nothing Then Grid.AplicaFiltro()
            End Set
        End Property

        Public Property FilterOperator As String
            Get
                Return sFilterOperator
            End Get
            Set(ByVal v As String)
                sFilterOperator = If(v, "")
                If Grid IsNot Nothing Then Grid.AplicaFiltro()
            End Set
        End Property
    End Class

    Public Class C1DataColumnCollection
        Implements IEnumerable

        Private ReadOnly Grid As C1TrueDBGrid
        Friend ReadOnly Lista As New List(Of C1DataColumn)

        Friend Sub New(ByVal g As C1TrueDBGrid)
            Grid = g
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Lista.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As C1DataColumn
            Get
                Return Lista(Index)
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal DataField As String) As C1DataColumn
            Get
                For Each c As C1DataColumn In Lista
                    If String.Equals(c.DataField, DataField, StringComparison.OrdinalIgnoreCase) Then Return c
                Next
                Throw New ArgumentException("Columna no encontrada: " & DataField)
            End Get
        End Property

        Public Function Add(ByVal Columna As C1DataColumn) As Integer
            Columna.Grid = Grid
            Lista.Add(Columna)
            Grid.BaseColumns.Add(Columna.Columna)
            Return Lista.Count - 1
        End Function

        Friend Sub Clear()
            Lista.Clear()
            Grid.BaseColumns.Clear()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Lista.GetEnumerator()
        End Function
    End Class

    Public Class C1DisplayColumn
        Public ReadOnly Property DataColumn As C1DataColumn

        Friend Sub New(ByVal c As C1DataColumn)
            DataColumn = c
        End Sub

        Public Property Visible As Boolean
            Get
                Return DataColumn.Columna.Visible
            End Get
            Set(ByVal v As Boolean)
                DataColumn.Columna.Visible = v
            End Set
        End Property

        Public Property Locked As Boolean
            Get
                Return DataColumn.Columna.ReadOnly
            End Get
            Set(ByVal v As Boolean)
                DataColumn.Columna.ReadOnly = v
            End Set
        End Property

        Public Property AllowSizing As Boolean
            Get
                Return DataColumn.Columna.Resizable <> DataGridViewTriState.False
            End Get
            Set(ByVal v As Boolean)
                DataColumn.Columna.Resizable = If(v, DataGridViewTriState.True, DataGridViewTriState.False)
            End Set
        End Property

        Public Sub AutoSize()
            If DataColumn.Grid IsNot Nothing AndAlso DataColumn.Columna.Index >= 0 Then
                DataColumn.Grid.AutoResizeColumn(DataColumn.Columna.Index)
            End If
        End Sub
    End Class

    Public Class C1DisplayColumnCollection
        Implements IEnumerable

        Private ReadOnly Grid As C1TrueDBGrid

        Friend Sub New(ByVal g As C1TrueDBGrid)
            Grid = g
        End Sub

        Private Function Lista() As List(Of C1DisplayColumn)
            Dim l As New List(Of C1DisplayColumn)
            For Each c As C1DataColumn In Grid.Columns.Lista
                l.Add(Grid.Mostrada(c))
            Next
            Return l
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Grid.Columns.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As C1DisplayColumn
            Get
                Return Grid.Mostrada(Grid.Columns(Index))
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Columna As C1DataColumn) As C1DisplayColumn
            Get
                Return Grid.Mostrada(Columna)
            End Get
        End Property

        Public Function IndexOf(ByVal Columna As C1DisplayColumn) As Integer
            Return Grid.Columns.Lista.IndexOf(Columna.DataColumn)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Lista().GetEnumerator()
        End Function
    End Class

    Public Class SplitRows
        Private ReadOnly Grid As C1TrueDBGrid

        Friend Sub New(ByVal g As C1TrueDBGrid)
            Grid = g
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Grid.VisibleRows
            End Get
        End Property
    End Class

    Public Class Split
        Private ReadOnly Grid As C1TrueDBGrid

        Public ReadOnly Property DisplayColumns As C1DisplayColumnCollection
        Public ReadOnly Property Rows As SplitRows
        Public ReadOnly Property EditorStyle As New Style
        Public ReadOnly Property HighLightRowStyle As New Style
        ''' <summary>
        ''' Only stored in this stub and read by nothing in it, whereas in the ComponentOne grid it
        ''' decides whether clicking a column header selects that column.
        ''' </summary>
        Public Property AllowColSelect As Boolean = True

        Friend Sub New(ByVal g As C1TrueDBGrid)
            Grid = g
            DisplayColumns = New C1DisplayColumnCollection(g)
            Rows = New SplitRows(g)
        End Sub

        Public Property AllowColMove As Boolean
            Get
                Return Grid.AllowUserToOrderColumns
            End Get
            Set(ByVal v As Boolean)
                Grid.AllowUserToOrderColumns = v
            End Set
        End Property

        Public Property AllowHorizontalSizing As Boolean
            Get
                Return Grid.AllowUserToResizeColumns
            End Get
            Set(ByVal v As Boolean)
                Grid.AllowUserToResizeColumns = v
            End Set
        End Property

        Public Property AllowVerticalSizing As Boolean
            Get
                Return Grid.AllowUserToResizeRows
            End Get
            Set(ByVal v As Boolean)
                Grid.AllowUserToResizeRows = v
            End Set
        End Property
    End Class

    ''' <summary>A DataGridView that binds to a DataSet member and speaks in C1 columns and splits.</summary>
    Public Class C1TrueDBGrid
        Inherits DataGridView
        Implements ISupportInitialize

        Public Class ColEventArgs
            Inherits EventArgs
            Public ReadOnly Property Column As C1DisplayColumn
            Public Sub New(ByVal c As C1DisplayColumn)
                Column = c
            End Sub
        End Class

        Public Class BeforeColEditEventArgs
            Inherits EventArgs
            Public ReadOnly Property Column As C1DisplayColumn
            Public Property Cancel As Boolean
            Public Sub New(ByVal c As C1DisplayColumn)
                Column = c
            End Sub
        End Class

        Public Class BeforeColUpdateEventArgs
            Inherits EventArgs
            Public ReadOnly Property Column As C1DisplayColumn
            Public ReadOnly Property OldValue As Object
            Public Property Cancel As Boolean
            Public Sub New(ByVal c As C1DisplayColumn, ByVal Anterior As Object)
                Column = c
                OldValue = Anterior
            End Sub
        End Class

        Public Class CancelEventArgs
            Inherits EventArgs
            Public Property Cancel As Boolean
        End Class

        Public Class ErrorEventArgs
            Inherits EventArgs
            Public ReadOnly Property Exception As Exception
            Public Property Handled As Boolean
            Public Sub New(ByVal ex As Exception)
                Exception = ex
            End Sub
        End Class

        Public Event BeforeColEdit(ByVal sender As Object, ByVal e As BeforeColEditEventArgs)
        Public Event BeforeColUpdate(ByVal sender As Object, ByVal e As BeforeColUpdateEventArgs)
        Public Event AfterColUpdate(ByVal sender As Object, ByVal e As ColEventArgs)
        Public Event BeforeUpdate(ByVal sender As Object, ByVal e As CancelEventArgs)
        Public Event BeforeDelete(ByVal sender As Object, ByVal e As CancelEventArgs)
        Public Event AfterDelete(ByVal sender As Object, ByVal e As EventArgs)
        Public Event ButtonClick(ByVal sender As Object, ByVal e As ColEventArgs)
        Public Event [Error](ByVal sender As Object, ByVal e As ErrorEventArgs)
        Public Event OnInit(ByVal sender As Object, ByVal e As EventArgs)

        Private ReadOnly colColumnas As C1DataColumnCollection
        Private ReadOnly dicMostradas As New Dictionary(Of C1DataColumn, C1DisplayColumn)
        Private ReadOnly oSplit As Split
        Private bFilterBar As Boolean
        ''' <summary>
        ''' Only stored in this stub and read by nothing in it, so it changes nothing on screen,
        ''' unlike the ComponentOne grid, where it sets how the current cell or row is marked.
        ''' </summary>
        Public Property MarqueeStyle As MarqueeEnum = MarqueeEnum.DottedCellBorder

        Public Sub New()
            colColumnas = New C1DataColumnCollection(Me)
            oSplit = New Split(Me)
            AutoGenerateColumns = False
            AllowUserToAddRows = False
            AllowUserToDeleteRows = False
            EditMode = DataGridViewEditMode.EditProgrammatically
        End Sub

        Friend ReadOnly Property BaseColumns As DataGridViewColumnCollection
            Get
                Return MyBase.Columns
            End Get
        End Property

        Friend Function Mostrada(ByVal c As C1DataColumn) As C1DisplayColumn
            If Not dicMostradas.ContainsKey(c) Then dicMostradas(c) = New C1DisplayColumn(c)
            Return dicMostradas(c)
        End Function

        Public Shadows ReadOnly Property Columns As C1DataColumnCollection
            Get
                Return colColumnas
            End Get
        End Property

        Public ReadOnly Property Splits(ByVal Index As Integer) As Split
            Get
                ' The index is ignored in this stub: every index gives the one split, so settings
                ' made through Splits(1) land on the same object as Splits(0), whereas the
                ' ComponentOne grid can hold several splits, each with its own settings.
                Return oSplit
            End Get
        End Property

        Private oOrigen As Object
        Private sMiembro As String = ""
        Private cmPadre As CurrencyManager
        Private filaPadre As DataRow
        Private sClavePadre As String = ""
        Private sFiltroRelacion As String = ""

        ''' <summary>What SetDataBinding was given (the DataSet), not the view the grid shows.</summary>
        Public Shadows Property DataSource As Object
            Get
                Return If(oOrigen, MyBase.DataSource)
            End Get
            Set(ByVal v As Object)
                SetDataBinding(v, "", True)
            End Set
        End Property

        ''' <summary>
        ''' Binds to a table of the DataSet ("CAB") or to the lines of the current row of a parent
        ''' table through a relation ("CAB.CAB_LIN"); holdFields False rebuilds Columns from the table.
        ''' </summary>
        Public Sub SetDataBinding(ByVal dataSource As Object, ByVal dataMember As String, ByVal holdFields As Boolean)
            Dim ds As DataSet = TryCast(dataSource, DataSet)
            CierraEdicion()
            If Not holdFields Then
                colColumnas.Clear()
                dicMostradas.Clear()
                If ds IsNot Nothing Then
                    For Each dc As DataColumn In TablaDe(ds, dataMember).Columns
                        Dim c As New C1DataColumn
                        c.DataField = dc.ColumnName
                        c.Caption = dc.ColumnName
                        colColumnas.Add(c)
                    Next
                End If
            End If
            If dataSource Is oOrigen AndAlso If(dataMember, "") = sMiembro AndAlso cmPadre IsNot Nothing Then
                ' Bound again to the same lines: a fresh view of the parent's current row.
                MyBase.DataSource = Nothing
                PadreCambiado(Nothing, EventArgs.Empty)
                Exit Sub
            End If
            oOrigen = dataSource
            sMiembro = If(dataMember, "")
            Enlaza()
        End Sub

        ' The table at the end of a member path such as "CAB" or "CAB.CAB_LIN".
        Private Shared Function TablaDe(ByVal ds As DataSet, ByVal dataMember As String) As DataTable
            Dim partes() As String = dataMember.Split("."c)
            Dim t As DataTable = ds.Tables(partes(0))
            For i As Integer = 1 To partes.Length - 1
                t = ds.Relations(partes(i)).ChildTable
            Next
            Return t
        End Function

        Private Sub Enlaza()
            If cmPadre IsNot Nothing Then
                RemoveHandler cmPadre.CurrentChanged, AddressOf PadreCambiado
                RemoveHandler cmPadre.PositionChanged, AddressOf PadreCambiado
                RemoveHandler cmPadre.ItemChanged, AddressOf PadreCambiado
                cmPadre = Nothing
            End If
            filaPadre = Nothing
            Dim ds As DataSet = TryCast(oOrigen, DataSet)
            If ds Is Nothing OrElse sMiembro = "" Then
                MyBase.DataSource = oOrigen
            ElseIf Not sMiembro.Contains(".") Then
                sFiltroRelacion = ""
                MyBase.DataSource = New DataView(ds.Tables(sMiembro))
            ElseIf BindingContext IsNot Nothing Then
                ' The lines follow the current row of the parent table.
                cmPadre = CType(BindingContext(ds, sMiembro.Substring(0, sMiembro.LastIndexOf("."c))), CurrencyManager)
                AddHandler cmPadre.CurrentChanged, AddressOf PadreCambiado
                AddHandler cmPadre.PositionChanged, AddressOf PadreCambiado
                AddHandler cmPadre.ItemChanged, AddressOf PadreCambiado
                Dim padre As DataTable = TablaDe(ds, sMiembro.Substring(0, sMiembro.LastIndexOf("."c)))
                RemoveHandler padre.RowChanged, AddressOf PadreCambiado
                AddHandler padre.RowChanged, AddressOf PadreCambiado
                PadreCambiado(Nothing, EventArgs.Empty)
            End If
            AplicaFiltro()
        End Sub

        Private Sub PadreCambiado(ByVal sender As Object, ByVal e As EventArgs)
            Dim relacion As DataRelation = CType(oOrigen, DataSet).Relations(sMiembro.Substring(sMiembro.LastIndexOf("."c) + 1))
            Dim fila As DataRow = Nothing
            If cmPadre.Count > 0 Then fila = CType(cmPadre.List(Math.Max(cmPadre.Position, 0)), DataRowView).Row
            Dim clave As String = If(fila Is Nothing, "", String.Join(ChrW(1), relacion.ParentColumns.Select(Function(c) fila(c).ToString)))
            ' Only a new parent row, or a new key in it, changes the lines shown.
            If MyBase.DataSource IsNot Nothing AndAlso fila Is filaPadre AndAlso clave = sClavePadre Then Exit Sub
            filaPadre = fila
            sClavePadre = clave
            MyBase.DataSource = Nothing
            RemoveHandler relacion.ChildTable.TableNewRow, AddressOf LineaNueva
            AddHandler relacion.ChildTable.TableNewRow, AddressOf LineaNueva
            ' A plain view filtered on the parent's key; new lines take the key in LineaNueva.
            Dim filtro As String = "1=0"
            If fila IsNot Nothing Then
                filtro = String.Join(" AND ", Enumerable.Range(0, relacion.ChildColumns.Length).Select(
                    Function(i) Condicion(relacion.ChildColumns(i).ColumnName, fila(relacion.ParentColumns(i)))))
            End If
            sFiltroRelacion = filtro
            MyBase.DataSource = New DataView(relacion.ChildTable)
            AplicaFiltro()
        End Sub

        Private Shared Function Condicion(ByVal Campo As String, ByVal v As Object) As String
            If IsDBNull(v) Then Return "[" & Campo & "] IS NULL"
            If TypeOf v Is String Then Return "[" & Campo & "] = '" & CStr(v).Replace("'", "''") & "'"
            If TypeOf v Is Date Then Return "[" & Campo & "] = #" & CDate(v).ToString("MM/dd/yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "#"
            Return "[" & Campo & "] = " & Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
        End Function

        ' A line added while bound to a parent row takes the parent's key, as a related view does.
        Private Sub LineaNueva(ByVal sender As Object, ByVal e As DataTableNewRowEventArgs)
            If filaPadre Is Nothing OrElse Not sMiembro.Contains(".") Then Exit Sub
            Dim relacion As DataRelation = CType(oOrigen, DataSet).Relations(sMiembro.Substring(sMiembro.LastIndexOf("."c) + 1))
            If relacion.ChildTable IsNot e.Row.Table Then Exit Sub
            For i As Integer = 0 To relacion.ChildColumns.Length - 1
                If IsDBNull(e.Row(relacion.ChildColumns(i))) Then e.Row(relacion.ChildColumns(i)) = filaPadre(relacion.ParentColumns(i))
            Next
        End Sub

        Protected Overrides Sub OnBindingContextChanged(ByVal e As EventArgs)
            MyBase.OnBindingContextChanged(e)
            If cmPadre Is Nothing AndAlso sMiembro.Contains(".") Then Enlaza()
        End Sub

        ' Rows deleted, moved (a new row is made first) or cleared under an open edit, or a new
        ' binding: the edit ends first, so the typed text stays with its row and the grid goes on.
        Private tTabla As DataTable

        Protected Overrides Sub OnDataSourceChanged(ByVal e As EventArgs)
            CierraEdicion()
            If tTabla IsNot Nothing Then
                RemoveHandler tTabla.RowDeleting, AddressOf CierraEdicion
                RemoveHandler tTabla.TableClearing, AddressOf CierraEdicion
                RemoveHandler tTabla.TableNewRow, AddressOf CierraEdicion
            End If
            tTabla = If(Vista Is Nothing, Nothing, Vista.Table)
            If tTabla IsNot Nothing Then
                AddHandler tTabla.RowDeleting, AddressOf CierraEdicion
                AddHandler tTabla.TableClearing, AddressOf CierraEdicion
                AddHandler tTabla.TableNewRow, AddressOf CierraEdicion
            End If
            MyBase.OnDataSourceChanged(e)
        End Sub

        Private Sub CierraEdicion()
            If IsCurrentCellInEditMode AndAlso Not TerminaEdicion() Then CancelEdit()
        End Sub

        Private ReadOnly Property Vista As DataView
            Get
                Return TryCast(MyBase.DataSource, DataView)
            End Get
        End Property

        Friend Sub AplicaFiltro()
            Dim v As DataView = Vista
            If v Is Nothing Then Exit Sub
            ' The filter bar narrows the rows of the relation (if any).
            Dim filtro As String = sFiltroRelacion
            If bFilterBar Then
                For Each c As C1DataColumn In colColumnas.Lista
                    If c.FilterText <> "" AndAlso c.DataField <> "" Then
                        Dim campo As String = "Convert([" & c.DataField & "], 'System.String')"
                        Dim texto As String = "'" & c.FilterText.Replace("'", "''") & "'"
                        If filtro <> "" Then filtro &= " AND "
                        If c.FilterOperator.ToLower = "like" Then
                            filtro &= campo & " LIKE " & texto
                        Else
                            filtro &= campo & " = " & texto
                        End If
                    End If
                Next
            End If
            If v.RowFilter = filtro Then Exit Sub
            ' The current column stays where the user put it while the rows change.
            Dim columna As Integer = Col
            v.RowFilter = filtro
            iCol = columna
            If CurrentCell IsNot Nothing AndAlso CurrentCell.ColumnIndex <> columna AndAlso columna < MyBase.Columns.Count AndAlso MyBase.Columns(columna).Visible Then CurrentCell = MyBase.Rows(CurrentCell.RowIndex).Cells(columna)
        End Sub

        ''' <summary>
        ''' Turning this on in this stub draws no filter row for the user to type in. Only
        ''' FilterText and FilterOperator set from code narrow the rows, whereas the ComponentOne
        ''' grid shows an editable filter bar above the data.
        ''' </summary>
        Public Property FilterBar As Boolean
            Get
                Return bFilterBar
            End Get
            Set(ByVal v As Boolean)
                bFilterBar = v
                AplicaFiltro()
            End Set
        End Property

        ''' <summary>
        ''' Counts every row bound to the grid in this stub, not only the rows that fit on screen as
        ''' the ComponentOne grid's VisibleRows does, so with a long list it is larger here.
        ''' Split.Rows.Count gives this same number.
        ''' </summary>
        Public ReadOnly Property VisibleRows As Integer
            Get
                Return MyBase.Rows.Count
            End Get
        End Property

        ' The new row is kept here, not by the DataGridView: going one past the last row adds a
        ' pending row to the view, committed when the user leaves it and dropped if nothing was typed.
        Public Property AllowAddNew As Boolean
        Private bFilaNuevaTocada As Boolean

        Public Property AllowDelete As Boolean
            Get
                Return AllowUserToDeleteRows
            End Get
            Set(ByVal v As Boolean)
                AllowUserToDeleteRows = v
            End Set
        End Property

        Public Property Row As Integer
            Get
                If CurrentCell Is Nothing Then Return -1
                Return CurrentCell.RowIndex
            End Get
            Set(ByVal v As Integer)
                If Not TerminaEdicion() Then Exit Property
                Dim alNuevo As Boolean = v = MyBase.Rows.Count AndAlso AllowAddNew AndAlso Vista IsNot Nothing
                If alNuevo AndAlso AddNewMode = AddNewModeEnum.AddNewCurrent Then Exit Property
                ' Leaving a row updates it first (BeforeUpdate, then the commit).
                If CurrentRow IsNot Nothing AndAlso v <> CurrentRow.Index Then
                    Dim a As New DataGridViewCellCancelEventArgs(CurrentCell.ColumnIndex, CurrentRow.Index)
                    OnRowValidating(a)
                    If a.Cancel Then Exit Property
                End If
                If alNuevo Then
                    bFilaNuevaTocada = False
                    Dim nueva As DataRowView = Vista.AddNew()
                    For Each dc As C1DataColumn In colColumnas.Lista
                        If dc.DefaultValue IsNot Nothing AndAlso dc.DataField <> "" Then nueva(dc.DataField) = dc.DefaultValue
                    Next
                End If
                If v < 0 OrElse v >= MyBase.Rows.Count Then Exit Property
                Dim c As Integer = If(CurrentCell Is Nothing, PrimeraVisible(), CurrentCell.ColumnIndex)
                If c >= 0 AndAlso Not (CurrentCell IsNot Nothing AndAlso CurrentCell.RowIndex = v) Then CurrentCell = MyBase.Rows(v).Cells(c)
            End Set
        End Property

        ' The column stays current while no row is shown (a filter that leaves no rows).
        Private iCol As Integer

        Protected Overrides Sub OnCurrentCellChanged(ByVal e As EventArgs)
            If CurrentCell IsNot Nothing Then iCol = CurrentCell.ColumnIndex
            MyBase.OnCurrentCellChanged(e)
        End Sub

        Public Property Col As Integer
            Get
                If CurrentCell Is Nothing Then Return iCol
                Return CurrentCell.ColumnIndex
            End Get
            Set(ByVal v As Integer)
                If v < 0 OrElse v >= MyBase.Columns.Count OrElse Not MyBase.Columns(v).Visible Then Exit Property
                If CurrentCell IsNot Nothing AndAlso CurrentCell.ColumnIndex <> v AndAlso Not TerminaEdicion() Then Exit Property
                iCol = v
                If CurrentCell Is Nothing Then
                    If MyBase.Rows.Count > 0 Then CurrentCell = MyBase.Rows(0).Cells(v)
                ElseIf CurrentCell.ColumnIndex <> v Then
                    CurrentCell = MyBase.Rows(CurrentCell.RowIndex).Cells(v)
                End If
            End Set
        End Property

        Private Function PrimeraVisible() As Integer
            For i As Integer = 0 To MyBase.Columns.Count - 1
                If MyBase.Columns(i).Visible Then Return i
            Next
            Return -1
        End Function

        Public Property EditActive As Boolean
            Get
                Return IsCurrentCellInEditMode
            End Get
            Set(ByVal v As Boolean)
                If v Then
                    If CurrentCell IsNot Nothing AndAlso Not IsCurrentCellInEditMode Then BeginEdit(False)
                Else
                    TerminaEdicion()
                End If
            End Set
        End Property

        Private ReadOnly Property CajaEdicion As TextBox
            Get
                Return TryCast(EditingControl, TextBox)
            End Get
        End Property

        Public Property SelectedText As String
            Get
                Return If(CajaEdicion Is Nothing, "", CajaEdicion.SelectedText)
            End Get
            Set(ByVal v As String)
                If CajaEdicion IsNot Nothing Then CajaEdicion.SelectedText = v
            End Set
        End Property

        Public Property SelectionStart As Integer
            Get
                Return If(CajaEdicion Is Nothing, 0, CajaEdicion.SelectionStart)
            End Get
            Set(ByVal v As Integer)
                If CajaEdicion IsNot Nothing Then CajaEdicion.SelectionStart = v
            End Set
        End Property

        Public Property SelectionLength As Integer
            Get
                Return If(CajaEdicion Is Nothing, 0, CajaEdicion.SelectionLength)
            End Get
            Set(ByVal v As Integer)
                If CajaEdicion IsNot Nothing Then CajaEdicion.SelectionLength = v
            End Set
        End Property

        Public ReadOnly Property AddNewMode As AddNewModeEnum
            Get
                If CurrentRow Is Nothing Then Return AddNewModeEnum.NoAddNew
                Dim drv As DataRowView = TryCast(CurrentRow.DataBoundItem, DataRowView)
                If drv IsNot Nothing AndAlso drv.IsNew Then Return If(bFilaNuevaTocada OrElse CeldaCambiada(), AddNewModeEnum.AddNewPending, AddNewModeEnum.AddNewCurrent)
                Return AddNewModeEnum.NoAddNew
            End Get
        End Property

        ''' <summary>Removes the current row; a pending new row is dropped. BeforeDelete is not raised.</summary>
        Public Sub Delete()
            If CurrentRow Is Nothing Then Exit Sub
            Dim drv As DataRowView = TryCast(CurrentRow.DataBoundItem, DataRowView)
            If drv Is Nothing Then Exit Sub
            If IsCurrentCellInEditMode Then CancelEdit()
            If drv.IsNew Then
                drv.CancelEdit()
            Else
                drv.Delete()
            End If
        End Sub

        Public Function CellContaining(ByVal x As Integer, ByVal y As Integer, ByRef rowAt As Integer, ByRef colAt As Integer) As Boolean
            Dim h As HitTestInfo = HitTest(x, y)
            rowAt = h.RowIndex
            colAt = h.ColumnIndex
            Return h.RowIndex >= 0 AndAlso h.ColumnIndex >= 0
        End Function

        Private Function DisplayDe(ByVal IndiceColumna As Integer) As C1DisplayColumn
            For Each c As C1DataColumn In colColumnas.Lista
                If c.Columna.Index = IndiceColumna Then Return Mostrada(c)
            Next
            Return Nothing
        End Function

        ' --- Events raised from the DataGridView's own ---

        Protected Overridable Sub OnBeforeColEdit(ByVal e As BeforeColEditEventArgs)
            RaiseEvent BeforeColEdit(Me, e)
        End Sub

        Protected Overridable Sub OnBeforeColUpdate(ByVal e As BeforeColUpdateEventArgs)
            RaiseEvent BeforeColUpdate(Me, e)
        End Sub

        Protected Overridable Sub OnAfterColUpdate(ByVal e As ColEventArgs)
            RaiseEvent AfterColUpdate(Me, e)
        End Sub

        Protected Overridable Sub OnBeforeUpdate(ByVal e As CancelEventArgs)
            RaiseEvent BeforeUpdate(Me, e)
        End Sub

        Protected Overridable Sub OnBeforeDelete(ByVal e As CancelEventArgs)
            RaiseEvent BeforeDelete(Me, e)
        End Sub

        Protected Overridable Sub OnAfterDelete(ByVal e As EventArgs)
            RaiseEvent AfterDelete(Me, e)
        End Sub

        Protected Overridable Sub OnButtonClick(ByVal e As ColEventArgs)
            RaiseEvent ButtonClick(Me, e)
        End Sub

        Protected Overridable Sub OnError(ByVal e As ErrorEventArgs)
            RaiseEvent [Error](Me, e)
        End Sub

        Protected Overrides Sub OnCellBeginEdit(ByVal e As DataGridViewCellCancelEventArgs)
            Dim dc As C1DisplayColumn = DisplayDe(e.ColumnIndex)
            If dc IsNot Nothing Then
                Dim a As New BeforeColEditEventArgs(dc)
                OnBeforeColEdit(a)
                e.Cancel = a.Cancel
            End If
            ' The row keeps what is typed as its proposed values until the user leaves it.
            Dim drv As DataRowView = TryCast(MyBase.Rows(e.RowIndex).DataBoundItem, DataRowView)
            If Not e.Cancel AndAlso drv IsNot Nothing AndAlso Not drv.IsEdit AndAlso Not drv.IsNew Then drv.BeginEdit()
            MyBase.OnCellBeginEdit(e)
        End Sub

        ' Ends the current cell's edit as C1 does: BeforeColUpdate (Cancel keeps the old value),
        ' the value goes into the row, then AfterColUpdate. Returns False when the edit cannot end.
        Private bTerminandoEdicion As Boolean

        Friend Function TerminaEdicion() As Boolean
            If Not IsCurrentCellInEditMode OrElse bTerminandoEdicion Then Return True
            bTerminandoEdicion = True
            Try
                Dim celda As DataGridViewCell = CurrentCell
                Dim dc As C1DisplayColumn = DisplayDe(celda.ColumnIndex)
                If dc Is Nothing OrElse Not CeldaCambiada() Then Return EndEdit()
                Dim anterior As Object = celda.Value
                Dim a As New BeforeColUpdateEventArgs(dc, If(anterior Is Nothing, DBNull.Value, anterior))
                Dim enfocada As Boolean = ContainsFocus
                OnBeforeColUpdate(a)
                If a.Cancel Then
                    ' Mono's grid drops the focus with the editor it hides (or a message box took
                    ' it): it comes back to the grid, which takes typing again.
                    Dim cancelada As Boolean = CancelEdit()
                    If enfocada AndAlso Not ContainsFocus Then Focus()
                    Return cancelada
                End If
                If EsFilaNueva(celda.OwningRow) Then bFilaNuevaTocada = True
                If Not EndEdit() Then Return False
                OnAfterColUpdate(New ColEventArgs(dc))
                Return True
            Finally
                bTerminandoEdicion = False
            End Try
        End Function

        ' The current cell's editor holds text that differs from the cell's value.
        Private Function CeldaCambiada() As Boolean
            Return IsCurrentCellInEditMode AndAlso EditingControl IsNot Nothing AndAlso
                (IsCurrentCellDirty OrElse EditingControl.Text <> Convert.ToString(CurrentCell.FormattedValue))
        End Function

        Protected Overrides Sub OnCellValidating(ByVal e As DataGridViewCellValidatingEventArgs)
            If Not TerminaEdicion() Then e.Cancel = True
            MyBase.OnCellValidating(e)
        End Sub

        ' A click elsewhere, or leaving the grid, ends the cell's edit as C1 does before Mono's grid
        ' commits the editor's text itself. A right click (the context menu) starts no edit, and a
        ' click that could not leave the row leaves the selection on the current cell.
        Protected Overrides Sub OnLeave(ByVal e As EventArgs)
            TerminaEdicion()
            MyBase.OnLeave(e)
        End Sub

        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            If Not TerminaEdicion() Then Exit Sub
            If e.Button = MouseButtons.Left Then
                dUltimaPulsacion = Date.Now
                pUltimaPulsacion = PointToScreen(e.Location)
            End If
            MyBase.OnMouseDown(e)
            If e.Button = MouseButtons.Right Then TerminaEdicion()
            If CurrentCell IsNot Nothing AndAlso Not CurrentCell.Selected Then
                ClearSelection()
                CurrentCell.Selected = True
            End If
        End Sub

        ' A click on the current cell opens its editor, so the second click of a double-click lands
        ' in the editor: it is still the grid's double-click.
        Private dUltimaPulsacion As Date
        Private pUltimaPulsacion As Point

        Private Sub Editor_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
            Dim p As Point = CType(sender, Control).PointToScreen(e.Location)
            Dim zona As Size = SystemInformation.DoubleClickSize
            If e.Button = MouseButtons.Left AndAlso (Date.Now - dUltimaPulsacion).TotalMilliseconds <= SystemInformation.DoubleClickTime AndAlso
                Math.Abs(p.X - pUltimaPulsacion.X) <= zona.Width AndAlso Math.Abs(p.Y - pUltimaPulsacion.Y) <= zona.Height Then
                dUltimaPulsacion = Date.MinValue
                Dim enRejilla As Point = PointToClient(p)
                BeginInvoke(New MethodInvoker(Sub()
                                                  OnDoubleClick(EventArgs.Empty)
                                                  OnMouseDoubleClick(New MouseEventArgs(MouseButtons.Left, 2, enRejilla.X, enRejilla.Y, 0))
                                              End Sub))
            End If
        End Sub

        ' Every move of the current cell (a click, the keys, the code) comes here. Before it leaves
        ' the cell its edit ends, and before it leaves a row the row is updated (BeforeUpdate, then
        ' the commit); Mono's grid would otherwise commit both itself without either.
        Private bMoviendoCelda As Boolean

        Protected Overrides Function SetCurrentCellAddressCore(ByVal columnIndex As Integer, ByVal rowIndex As Integer, ByVal setAnchorCellAddress As Boolean, ByVal validateCurrentCell As Boolean, ByVal throughMouseClick As Boolean) As Boolean
            If bMoviendoCelda Then Return MyBase.SetCurrentCellAddressCore(columnIndex, rowIndex, setAnchorCellAddress, validateCurrentCell, throughMouseClick)
            bMoviendoCelda = True
            Try
                If CurrentCell IsNot Nothing AndAlso (columnIndex <> CurrentCell.ColumnIndex OrElse rowIndex <> CurrentCell.RowIndex) AndAlso Not TerminaEdicion() Then Return False
                If CurrentCell IsNot Nothing AndAlso rowIndex >= 0 AndAlso rowIndex <> CurrentCell.RowIndex Then
                    Dim a As New DataGridViewCellCancelEventArgs(CurrentCell.ColumnIndex, CurrentCell.RowIndex)
                    OnRowValidating(a)
                    If a.Cancel Then Return False
                End If
                Return MyBase.SetCurrentCellAddressCore(columnIndex, rowIndex, setAnchorCellAddress, validateCurrentCell, throughMouseClick)
            Finally
                bMoviendoCelda = False
            End Try
        End Function

        Protected Overrides Sub OnRowValidating(ByVal e As DataGridViewCellCancelEventArgs)
            If e.RowIndex >= 0 AndAlso e.RowIndex < MyBase.Rows.Count Then
                Dim drv As DataRowView = TryCast(MyBase.Rows(e.RowIndex).DataBoundItem, DataRowView)
                If drv IsNot Nothing AndAlso drv.IsNew AndAlso Not bFilaNuevaTocada Then
                    ' Nothing was typed in the new row: it goes away once the grid has left it.
                    BeginInvoke(New MethodInvoker(Sub() If drv.IsNew AndAlso Not bFilaNuevaTocada Then drv.CancelEdit()))
                ElseIf drv IsNot Nothing AndAlso Cambiada(drv) Then
                    Dim a As New CancelEventArgs
                    OnBeforeUpdate(a)
                    e.Cancel = a.Cancel OrElse Not CommitFila(drv)
                End If
            End If
            MyBase.OnRowValidating(e)
        End Sub

        ' Leaving the grid ends the cell's edit and updates the current row, as moving to another row does.
        Protected Overrides Sub OnValidating(ByVal e As System.ComponentModel.CancelEventArgs)
            If Not TerminaEdicion() Then e.Cancel = True
            If Not e.Cancel AndAlso CurrentRow IsNot Nothing Then
                Dim a As New DataGridViewCellCancelEventArgs(If(CurrentCell Is Nothing, 0, CurrentCell.ColumnIndex), CurrentRow.Index)
                OnRowValidating(a)
                e.Cancel = a.Cancel
            End If
            MyBase.OnValidating(e)
        End Sub

        ' A new row, or one whose proposed values differ from its current ones.
        Private Shared Function Cambiada(ByVal drv As DataRowView) As Boolean
            If drv.IsNew Then Return True
            If Not drv.IsEdit OrElse Not drv.Row.HasVersion(DataRowVersion.Proposed) Then Return False
            If Not drv.Row.HasVersion(DataRowVersion.Current) Then Return True
            For Each c As DataColumn In drv.Row.Table.Columns
                If Not Object.Equals(drv.Row(c, DataRowVersion.Proposed), drv.Row(c, DataRowVersion.Current)) Then Return True
            Next
            Return False
        End Function

        ' Keys reach OnKeyDown, OnKeyPress and OnKeyUp (where a derived grid may take them) before the
        ' grid acts on them: it does not start an edit by itself. A derived grid that takes every key
        ' without passing it on (read-only) still moves with the paging keys and Up and Down.
        Private bTeclaEnLaBase As Boolean

        Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
            bTeclaEnLaBase = True
            MyBase.OnKeyDown(e)
        End Sub

        Protected Overrides Function ProcessKeyEventArgs(ByRef m As Message) As Boolean
            Select Case m.Msg
                Case &H100
                    Dim e As New KeyEventArgs(CType(m.WParam.ToInt32(), Keys) Or ModifierKeys)
                    bTeclaEnLaBase = False
                    OnKeyDown(e)
                    Select Case e.KeyCode
                        Case Keys.Up, Keys.Down, Keys.PageUp, Keys.PageDown, Keys.Home, Keys.End
                            If Not bTeclaEnLaBase Then ProcessDataGridViewKey(e)
                    End Select
                    Return e.Handled
                Case &H102
                    Dim e As New KeyPressEventArgs(ChrW(m.WParam.ToInt32()))
                    OnKeyPress(e)
                    Return e.Handled
                Case &H101
                    Dim e As New KeyEventArgs(CType(m.WParam.ToInt32(), Keys) Or ModifierKeys)
                    OnKeyUp(e)
                    Return e.Handled
            End Select
            Return MyBase.ProcessKeyEventArgs(m)
        End Function

        ' The grid moves with the arrows, Tab and paging keys and deletes selected rows with Delete;
        ' typing and Enter are left to OnKeyPress and to the form.
        Protected Overrides Function ProcessDataGridViewKey(ByVal e As KeyEventArgs) As Boolean
            Select Case e.KeyCode
                Case Keys.Up, Keys.Down, Keys.Left, Keys.Right, Keys.Tab, Keys.Home, Keys.End, Keys.PageUp, Keys.PageDown, Keys.F2, Keys.Escape, Keys.Delete
                    Return MyBase.ProcessDataGridViewKey(e)
            End Select
            Return False
        End Function

        ' Enter is the form's (cyvezo moves the cursor on it); Tab first ends the edit as C1 does.
        Protected Overrides Function ProcessDialogKey(ByVal keyData As Keys) As Boolean
            Select Case keyData And Keys.KeyCode
                Case Keys.Enter
                    Return False
                Case Keys.Tab
                    If Not TerminaEdicion() Then Return True
            End Select
            Return MyBase.ProcessDialogKey(keyData)
        End Function

        ' Typing on the current cell starts editing it with the key typed, unless a handler took the key.
        Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
            MyBase.OnKeyPress(e)
            If e.Handled OrElse Char.IsControl(e.KeyChar) OrElse CurrentCell Is Nothing OrElse IsCurrentCellInEditMode OrElse CurrentCell.ReadOnly Then Exit Sub
            If BeginEdit(True) AndAlso CajaEdicion IsNot Nothing Then
                CajaEdicion.Text = e.KeyChar.ToString
                CajaEdicion.SelectionStart = 1
                e.Handled = True
            End If
        End Sub

        ' Commits the row's edit into the table; a data error (a constraint) keeps the user on it.
        Private Function CommitFila(ByVal drv As DataRowView) As Boolean
            Try
                If drv.IsNew Then
                    ' A new row goes into the table as a copy and the pending one is dropped: the
                    ' view then reports one row added, which the grid shows once.
                    Dim fila As DataRow = drv.Row.Table.NewRow()
                    fila.ItemArray = drv.Row.ItemArray
                    drv.Row.Table.Rows.Add(fila)
                    drv.CancelEdit()
                Else
                    drv.EndEdit()
                End If
                bFilaNuevaTocada = False
                Return True
            Catch ex As Exception
                InformaError(ex)
                Return False
            End Try
        End Function

        ' A data error goes to the Error event; unhandled, its message is shown.
        Private Sub InformaError(ByVal ex As Exception)
            Dim a As New ErrorEventArgs(ex)
            OnError(a)
            If Not a.Handled Then MsgBox(ex.Message, MsgBoxStyle.Exclamation)
        End Sub

        Private Shared Function EsFilaNueva(ByVal fila As DataGridViewRow) As Boolean
            Return fila IsNot Nothing AndAlso TypeOf fila.DataBoundItem Is DataRowView AndAlso CType(fila.DataBoundItem, DataRowView).IsNew
        End Function

        Protected Overrides Sub OnCellValueChanged(ByVal e As DataGridViewCellEventArgs)
            If e.RowIndex >= 0 AndAlso e.RowIndex < MyBase.Rows.Count AndAlso EsFilaNueva(MyBase.Rows(e.RowIndex)) Then bFilaNuevaTocada = True
            MyBase.OnCellValueChanged(e)
        End Sub

        Protected Overrides Sub OnCurrentCellDirtyStateChanged(ByVal e As EventArgs)
            If IsCurrentCellDirty AndAlso EsFilaNueva(CurrentRow) Then bFilaNuevaTocada = True
            MyBase.OnCurrentCellDirtyStateChanged(e)
        End Sub

        Protected Overrides Sub OnUserDeletingRow(ByVal e As DataGridViewRowCancelEventArgs)
            Dim a As New CancelEventArgs
            OnBeforeDelete(a)
            e.Cancel = a.Cancel
            MyBase.OnUserDeletingRow(e)
        End Sub

        Protected Overrides Sub OnUserDeletedRow(ByVal e As DataGridViewRowEventArgs)
            MyBase.OnUserDeletedRow(e)
            OnAfterDelete(EventArgs.Empty)
        End Sub

        Protected Overrides Sub OnCellClick(ByVal e As DataGridViewCellEventArgs)
            MyBase.OnCellClick(e)
            Dim dc As C1DisplayColumn = DisplayDe(e.ColumnIndex)
            If e.RowIndex >= 0 AndAlso dc IsNot Nothing AndAlso dc.DataColumn.Editor IsNot Nothing Then
                OnButtonClick(New ColEventArgs(dc))
            End If
        End Sub

        Protected Overrides Sub OnDataError(ByVal displayErrorDialogIfNoHandler As Boolean, ByVal e As DataGridViewDataErrorEventArgs)
            InformaError(e.Exception)
            e.ThrowException = False
        End Sub

        Protected Overrides Sub OnEditingControlShowing(ByVal e As DataGridViewEditingControlShowingEventArgs)
            ' Through the cell style, which the grid applies to the editor after this event.
            If Not oSplit.EditorStyle.BackColor.IsEmpty Then e.CellStyle.BackColor = oSplit.EditorStyle.BackColor
            If Not oSplit.EditorStyle.ForeColor.IsEmpty Then e.CellStyle.ForeColor = oSplit.EditorStyle.ForeColor
            RemoveHandler e.Control.MouseDown, AddressOf Editor_MouseDown
            AddHandler e.Control.MouseDown, AddressOf Editor_MouseDown
            MyBase.OnEditingControlShowing(e)
        End Sub

        Protected Overrides Sub OnRowPrePaint(ByVal e As DataGridViewRowPrePaintEventArgs)
            ' Only the back color of HighLightRowStyle is used in this stub, and it goes into the
            ' grid's selection color for all rows. Its ForeColor and Borders are ignored, whereas
            ' the ComponentOne grid applies the style as a whole.
            If Not oSplit.HighLightRowStyle.BackColor.IsEmpty Then DefaultCellStyle.SelectionBackColor = oSplit.HighLightRowStyle.BackColor
            MyBase.OnRowPrePaint(e)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            RaiseEvent OnInit(Me, EventArgs.Empty)
        End Sub
    End Class

End Namespace
