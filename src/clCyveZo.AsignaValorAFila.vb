' Copies a value into a DataRow field and into the form control stored in colControles under the
' same field name, or into just one of them. Valor may be a control, a plain value or DBNull. Its
' upper-cased runtime type name picks how it is read, and the column or control type picks how it
' is written. The row is written first and the control second, each in its own Try block, so a
' failure on the row stops the method before any control changes. Members are reached by late
' binding on Object, so Option Strict must be off.
Imports System.Data.OleDb
Imports C1.Win.C1Input


Partial Public Class clCyveZo

    ''' <summary>
    ''' ActualizaDr and ActualizaCtrl pick which side is written, and CorreEvento decides whether
    ''' DespuesAsignarValor is raised after the control is updated.
    ''' </summary>
    Public Sub AsignaValorAFila(ByVal Fila As DataRow, ByVal Campo As String, ByVal Valor As Object, Optional ByVal ActualizaDr As Boolean = True, Optional ByVal ActualizaCtrl As Boolean = True, Optional ByVal CorreEvento As Boolean = True)
        Try
            ' col is read only in the String branch. If the column name is not in the table, the
            ' lookup gives Nothing and reading col.DataType there throws.
            Dim col As DataColumn = Fila.Table.Columns(Campo)
            If ActualizaDr Then
                ' Dispatch is by the full type name in upper case. A Nothing Valor fails here with
                ' a null reference error, which the Catch below rethrows.
                Dim TipoVariable As String = Valor.GetType.ToString.ToUpper
                Select Case TipoVariable
                    Case "SYSTEM.WINDOWS.FORMS.CHECKBOX"
                        Fila(Campo) = Valor.Checked
                    Case "C1.WIN.C1INPUT.C1DATEEDIT", "C1.WIN.C1INPUT.C1NUMERICEDIT"
                        Fila(Campo) = Valor.value
                    ' Numbers and DBNull are stored as they are, and the DataRow converts them to
                    ' the column's own type.
                    Case "SYSTEM.DOUBLE", "SYSTEM.DECIMAL", "SYSTEM.INT32", "SYSTEM.INT16", "SYSTEM.SINGLE", "SYSTEM.DBNULL"
                        Fila(Campo) = Valor
                    Case "SYSTEM.STRING"
                        Dim TipoColumna As String = col.DataType.ToString.ToUpper
                        If TipoColumna = "SYSTEM.DATETIME" Then
                            ' For a DateTime column, the literal "HOY" stores the current date and
                            ' time. Any other string must parse as a date.
                            If Valor = "HOY" Then
                                Fila(Campo) = Now()
                            Else
                                ' CDate parses with the current culture, so the same text can give
                                ' different dates on machines with different regional settings.
                                Fila(Campo) = CDate(Valor)
                            End If
                        Else
                            Fila(Campo) = Valor.ToString
                        End If
                    Case "SYSTEM.DATETIME"
                        Fila(Campo) = Valor
                    Case "CYVEZO.TSDROPDOWN"
                        ' When the dropdown shows a special value, the hidden real value is stored
                        ' instead of its value or text.
                        If Valor.mostrarvalorespecial Then
                            Fila(Campo) = Valor.valorrealoculto
                        Else
                            ' The branch follows the type of the value the row holds now, not the
                            ' column type. A DBNull field therefore falls to Case Else and gets
                            ' the text.
                            Dim TipoDestino As String = Fila(Campo).GetType.ToString.ToUpper
                            Select Case TipoDestino
                                Case "SYSTEM.DOUBLE", "SYSTEM.DECIMAL", "SYSTEM.INT32", "SYSTEM.INT16", "SYSTEM.SINGLE"
                                    Fila(Campo) = Valor.value
                                Case Else
                                    Fila(Campo) = Valor.text
                            End Select
                        End If
                    Case Else
                        If Fila(Campo).GetType.ToString.ToUpper = "SYSTEM.BYTE[]" Then
                            Fila(Campo) = System.Text.Encoding.Unicode.GetBytes(Valor.text.ToString)
                        Else
                            Fila(Campo) = Valor.text
                        End If
                End Select
            End If
        Catch ex As Exception
            ' Rethrowing wraps every failure in a plain Exception with the same message. The
            ' original exception is kept as InnerException.
            Throw New Exception(ex.Message, ex)
        End Try
        Try
            If ActualizaCtrl Then
                ' The control type decides the conversion. The value's own type is examined inside
                ' each branch.
                Dim TipoObjetoForm As String = colControles(Campo).GetType.ToString.ToUpper
                Select Case TipoObjetoForm
                    Case "SYSTEM.WINDOWS.FORMS.CHECKBOX"
                        Dim TipoVariable As String = Valor.GetType.ToString.ToUpper
                        Select Case TipoVariable
                            ' Boolean or SByte values are assigned directly. Under late binding a
                            ' nonzero SByte becomes True.
                            Case "SYSTEM.BOOLEAN", "SYSTEM.SBYTE"
                                colControles(Campo).Checked = Valor
                            Case "SYSTEM.UINT64"
                                ' A UInt64 such as 5 checks the box, and 0 clears it.
                                colControles(Campo).Checked = (Valor <> 0)
                            Case "SYSTEM.DBNULL"
                                colControles(Campo).Checked = False
                            Case Else
                                colControles(Campo).Checked = Valor.Checked
                        End Select
                    Case "CYVEZO.TSDROPDOWN"
                        If colControles(Campo).mostrarvalorespecial Then
                            ' A plain literal is taken as the hidden real value itself. Another
                            ' tsDropDown passes its own hidden value along.
                            If Not (Valor.GetType Is GetType(cyvezo.tsDropDown)) Then
                                'en este caso se pasa el valor real oculto en forrma de literal
                                'esto ocurre cuando se pasa de un control a otro.
                                colControles(Campo).valorrealoculto = Valor 'No comprueba que es el valor el que se correponde con
                                'el control que lo contiene
                                colControles(Campo).CorreEventoFormatoEspecial(Valor)
                            Else
                                'en este caso se pasa el valor real oculto en forma de handle hacia el control que contiene el valor real
                                'esto ocurre cuando se pasa de una fiosico a su temporal y viceversa.
                                colControles(Campo).CorreEventoFormatoEspecial(Valor.valorrealoculto)
                            End If
                        ElseIf Valor.GetType Is GetType(String) Or Valor.GetType Is GetType(Double) Or Valor.GetType Is GetType(Integer) Then
                            ' Without a special value, only String, Double and Integer inputs
                            ' change the dropdown. Any other type leaves it as it is.
                            colControles(Campo).value = Valor
                        End If
                    Case "C1.WIN.C1INPUT.C1DATEEDIT", "C1.WIN.C1INPUT.C1NUMERICEDIT"
                        Dim TipoVariable As String = Valor.GetType.ToString.ToUpper
                        Select Case TipoVariable
                            Case "C1.WIN.C1INPUT.C1DATEEDIT", "C1.WIN.C1INPUT.C1NUMERICEDIT", "SYSTEM.DOUBLE", "SYSTEM.DECIMAL", "SYSTEM.INT32", "SYSTEM.INT16", "SYSTEM.SINGLE", "SYSTEM.DBNULL"
                                ' Numbers and DBNull go into the editor directly, while another
                                ' date or numeric editor passes its value.
                                Select Case TipoVariable
                                    Case "SYSTEM.DOUBLE", "SYSTEM.DECIMAL", "SYSTEM.INT32", "SYSTEM.INT16", "SYSTEM.SINGLE", "SYSTEM.DBNULL"
                                        colControles(Campo).value = Valor
                                    Case Else
                                        colControles(Campo).value = Valor.value
                                End Select
                            Case "SYSTEM.STRING"
                                ' For both editor kinds, a string is read as a date, and "HOY"
                                ' means now. Types not listed, such as Boolean, leave the editor
                                ' unchanged.
                                If Valor = "HOY" Then
                                    colControles(Campo).value = Now()
                                Else
                                    colControles(Campo).value = CDate(Valor)
                                End If
                            Case "SYSTEM.DATETIME"
                                colControles(Campo).value = Valor
                        End Select
                    Case Else
                        Dim TipoVariable As String = Valor.GetType.ToString.ToUpper
                        Select Case TipoVariable
                            Case "SYSTEM.WINDOWS.FORMS.CHECKBOX"
                                colControles(Campo).Checked = Valor.Checked
                            Case "SYSTEM.STRING", "SYSTEM.DATETIME"
                                colControles(Campo).text = Valor
                            Case "SYSTEM.DBNULL"
                                Dim TipoControl As String = colControles(Campo).GetType.ToString.ToUpper
                                If TipoControl = "C1.WIN.C1INPUT.C1NUMERICEDIT" Then
                                    colControles(Campo).value = 0
                                Else
                                    colControles(Campo).TEXT = ""
                                End If
                            Case "SYSTEM.DOUBLE", "SYSTEM.DECIMAL", "SYSTEM.INT32", "SYSTEM.INT16", "SYSTEM.SINGLE"
                                Dim TipoControl As String = colControles(Campo).GetType.ToString.ToUpper
                                If TipoControl = "C1.WIN.C1INPUT.C1NUMERICEDIT" Then
                                    colControles(Campo).value = Valor
                                Else
                                    colControles(Campo).TEXT = Valor
                                End If
                            ' These control types, passed as the value, leave the target control
                            ' unchanged.
                            Case "C1.WIN.C1INPUT.C1DROPDOWNCONTROL", "CYVEZO.TSDROPDOWN", "C1.WIN.C1INPUT.C1NUMERICEDIT"
                            Case "SYSTEM.BYTE[]"
                                colControles(Campo).text = System.Text.Encoding.Unicode.GetString(Valor)
                            Case Else
                                colControles(Campo).text = Valor.text
                        End Select
                End Select
                ' The event is raised only after a successful control update, so it never fires
                ' when ActualizaCtrl is False.
                If CorreEvento Then
                    'Si se definió una rutina manejadora de eventos para que me la llame
                    'cuando se produce este evento...
                    RaiseEvent DespuesAsignarValor(colControles(Campo))
                End If
            End If
        Catch ex As Exception
            ' Control errors are wrapped in the same way as row errors. The row may already have
            ' been changed by then.
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub

End Class
