' Proposes the identifier for a new record on the form. Nuevo takes one of three routes: a series
' picked in the series window, a special field left to NuevoSiguienteEspecial handlers, or a plain
' counter read from Constantesl. In the series and counter routes, tag keys on the focused control
' (CSEP, SIGS, SIG, PSIG, PSIGE, LSIG, NBD) shape the text. Each candidate is checked against the
' header table until a free one is found.
Imports cyvezo.CFG
Imports cyvezo.compartida
Imports C1.Win.C1TrueDBGrid
Imports MySql.Data.MySqlClient
Imports System.Data.SqlClient
Imports C1.Win.C1Input

Partial Public Class clCyveZo

	''' <summary>
	''' Returns True only when the series window closes with an empty sValorRetorno. Every other
	''' route returns False.
	''' </summary>
	Public Function Nuevo() As Boolean
		' devuelve si se ha cancelado el proceso
		Try
			bLimpiandoPantalla = True
			colControles(1).focus()
			bLimpiandoPantalla = False
			Nuevo = False
			If sVentanaSerie <> "" Then
				With CType(colVentanas(sVentanaSerie), clVentana)
					.Abre_Ventana("Serie", "*")
					If .sValorRetorno <> "" Then
						RaiseEvent NuevoSiguienteSerie(.sValorRetorno)
						' Focusing this control makes it cControlActivo, whose tags drive
						' everything below. The separator falls back to "/" when CSEP is empty.
						colControles(sCampoSiguienteSerie).focus()
						Dim sCSEP As String
						sCSEP = clFuncionesGenericas.Ttag(cControlActivo.tag, "CSEP")
						If sCSEP = "" Then sCSEP = "/"
						Dim drFila As DataRow
						' The counter row's COD is the SIGS tag, a dot and the series, and the
						' text after the dot leads the number. For example, COD "FAC.A" with VAN
						' "15" and the default separator gives "A/15". When LSIG is set, VAN goes
						' through rellena with LSIG as the length and "0" as the filler.
						drFila = clFuncionesGenericas.Lee_Registro(bdConexion, "Constantesl", "COD=""" & clFuncionesGenericas.Ttag(cControlActivo.TAG, "SIGS") & "." & MySqlHelper.EscapeString(.sValorRetorno) & """", "VAN", 1, False, True, Nothing)
						If clFuncionesGenericas.Ttag(cControlActivo.TAG, "LSIG") = "" Then
							cControlActivo.text = drFila("COD").ToString.Split(".")(1) & sCSEP & Trim(drFila("VAN").ToString)
						Else
							cControlActivo.text = drFila("COD").ToString.Split(".")(1) & sCSEP & clFuncionesGenericas.rellena("I", Trim(drFila("VAN").ToString), Val(clFuncionesGenericas.Ttag(cControlActivo.tag, "LSIG")), "0")
						End If


						' While the header table holds a row whose NBD column equals the
						' candidate, the counter is read again with the sixth argument set to
						' True, and a new candidate is built.
						drFila = clFuncionesGenericas.Lee_Registro(bdConexion, sNombreTablaCabecera, clFuncionesGenericas.Ttag(cControlActivo.TAG, "NBD") + "=""" & MySqlHelper.EscapeString(CStr(cControlActivo.TEXT)) & """", "", 0, False, True, Nothing)
						Do Until drFila Is Nothing

							drFila = clFuncionesGenericas.Lee_Registro(bdConexion, "Constantesl", "COD=""" & clFuncionesGenericas.Ttag(cControlActivo.TAG, "SIGS") & "." & MySqlHelper.EscapeString(.sValorRetorno) & """", "VAN", 1, True, True, Nothing)
							If clFuncionesGenericas.Ttag(cControlActivo.TAG, "LSIG") = "" Then
								cControlActivo.text = drFila("COD").ToString.Split(".")(1) & sCSEP & Trim(drFila("VAN").ToString)
							Else
								cControlActivo.text = drFila("COD").ToString.Split(".")(1) & sCSEP & clFuncionesGenericas.rellena("I", Trim(drFila("VAN").ToString), Val(clFuncionesGenericas.Ttag(cControlActivo.tag, "LSIG")), "0")
							End If

							drFila = clFuncionesGenericas.Lee_Registro(bdConexion, sNombreTablaCabecera, clFuncionesGenericas.Ttag(cControlActivo.TAG, "NBD") + "=""" & MySqlHelper.EscapeString(CStr(cControlActivo.TEXT)) & """", "", 0, False, True, Nothing)
						Loop

					Else
						' ha cancelado la pantalla de series
						Nuevo = True
					End If
				End With
			Else
				If sCampoSiguienteEspecial <> "" Then
					colControles(sCampoSiguienteEspecial).focus()
					RaiseEvent NuevoSiguienteEspecial()
				Else
					Dim sPrefijo As String
					sPrefijo = ""
					colControles(sCampoSiguiente).focus()
					Dim sCSEP As String
					sCSEP = clFuncionesGenericas.Ttag(cControlActivo.tag, "CSEP")
					If sCSEP = "" Then sCSEP = "/"
					Dim drFila As DataRow
					drFila = Nothing
					Dim bSalir As Boolean
					bSalir = False
					Do
						' bSalir is False on the first pass and True on every repeat, because the
						' loop continues only when the previous candidate already exists.
						bSalir = Not (drFila Is Nothing)
						drFila = clFuncionesGenericas.Lee_Registro(bdConexion, "Constantesl", "COD=""" & clFuncionesGenericas.Ttag(cControlActivo.TAG, "SIG") & """", "VAN", 1, bSalir, True, Nothing)
						' When PSIGE is set, the prefix comes from PrefijoSiguienteEspecial
						' handlers. Otherwise it comes from the VAA column of the Constantesl row
						' named by PSIG. When neither is set, both prefix and separator are left
						' out.
						If clFuncionesGenericas.Ttag(cControlActivo.tag, "PSIGE") <> "" Then
							RaiseEvent PrefijoSiguienteEspecial(sPrefijo)
							If clFuncionesGenericas.Ttag(cControlActivo.TAG, "LSIG") = "" Then
								' If no handler changes sPrefijo, the number starts with the
								' separator.
								cControlActivo.text = Trim(sPrefijo) & sCSEP & Trim(drFila("VAN").ToString)
							Else
								cControlActivo.text = Trim(sPrefijo) & sCSEP & clFuncionesGenericas.rellena("I", Trim(drFila("VAN").ToString), Val(clFuncionesGenericas.Ttag(cControlActivo.tag, "LSIG")), "0")
							End If
						ElseIf clFuncionesGenericas.Ttag(cControlActivo.tag, "PSIG") <> "" Then
							Dim drFilaPrefijo As DataRow
							drFilaPrefijo = clFuncionesGenericas.Lee_Registro(bdConexion, "Constantesl", "COD=""" & clFuncionesGenericas.Ttag(cControlActivo.tag, "PSIG") & """", "", 0, False, True, Nothing)
							If clFuncionesGenericas.Ttag(cControlActivo.TAG, "LSIG") = "" Then
								cControlActivo.text = Trim(drFilaPrefijo("VAA").ToString) & sCSEP & Trim(drFila("VAN").ToString)
							Else
								cControlActivo.text = Trim(drFilaPrefijo("VAA").ToString) & sCSEP & clFuncionesGenericas.rellena("I", Trim(drFila("VAN").ToString), Val(clFuncionesGenericas.Ttag(cControlActivo.tag, "LSIG")), "0")
							End If
						Else
							If clFuncionesGenericas.Ttag(cControlActivo.TAG, "LSIG") = "" Then
								cControlActivo.text = Trim(drFila("VAN").ToString)
							Else
								cControlActivo.text = clFuncionesGenericas.rellena("I", Trim(drFila("VAN").ToString), Val(clFuncionesGenericas.Ttag(cControlActivo.tag, "LSIG")), "0")
							End If
						End If

						' This check casts bdConexion to MySqlConnection, so a different
						' connection type fails here and lands in the Catch.
						drFila = clFuncionesGenericas.LeeRegistroSQLMySQL(CType(bdConexion, MySqlConnection), sSqlCabecera & " where " & clFuncionesGenericas.Ttag(cControlActivo.TAG, "NBD") & "='" & MySqlHelper.EscapeString(CStr(cControlActivo.text)) & "'", True)

					Loop Until drFila Is Nothing
				End If
			End If
		Catch ex As Exception
			' The message is shown first, then the error is rethrown wrapped, so callers still see
			' the failure.
			MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error en Nuevo")
			Throw New Exception(ex.Message, ex)
		End Try
	End Function



End Class
