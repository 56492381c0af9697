' Makes sure a book's header table and its template field catalog hold the payment retention
' columns (Retencion, TipoFactor, TasaOCuota, Base, Impuesto) and the transfer columns (Traslado,
' Base). Each check first reads the header table's columns through GetHeaderTableSchema. For every
' field it then looks up the template's definition record, and for a new one it runs ALTER TABLE
' on the header table before inserting the definition. Text fields use CLS_DOC_GRL01 records,
' while the float Base field uses a CLS_Doc_Num03 record that also takes the template's next
' letter. Both checks return 0 whenever they finish, and a failed ALTER TABLE comes back as an
' exception that carries the script text.
Imports System.Data.SqlClient

Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.BusinessLayer
Imports LORVAVEX.PROCNASA.GLOBAL

Imports LORVAVEX.PROCNASA.Exceptions

Imports LORVAVEX.MINETRA.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer

Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer

Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.Entities

Namespace DataLayer
	Partial Public Class CLS_ComplementosPagosDAL
		Inherits CLS_BaseDataObject

		''' <summary>
		''' Handles the retention fields in a fixed order, giving each a Coord_Y on the template
		''' layout: Retencion 20, TipoFactor 100, TasaOCuota 120, Base 80 and Impuesto 160.
		''' </summary>
		Private Function CheckFieldsHeaderComPagRet(ByVal BookName As String, ByVal TemplateId As Integer) As Integer
			' Yields an empty table whose columns mirror the header table, or Nothing when the
			' book name or table name is blank; the Nothing case makes the guard below skip every
			' step.
			Dim oData As DataTable = GetHeaderTableSchema(BookName)
			Dim sScript As String
			Dim sFinalScript As String = ""
			Dim sVersion As String
			Dim sFieldScr As String
			Dim sFieldName As String
			Dim sDocumentacion As String
			Dim oDoc() As CLS_DOC_GRL01
			Dim oDoc03() As CLS_Doc_Num03
			Dim oField As CLS_DOC_GRL01
			Dim oField03 As CLS_Doc_Num03

			sScript = "SELECT CAST(SERVERPROPERTY('productversion') AS VARCHAR)"

			' Any failure of the version query is swallowed, so a server that rejects it does not
			' stop the field checks.
			Try
				sVersion = CStr(SqlHelper.ExecuteScalar(sScript, CONFIG.SystemConnectionString, 9999))
			Catch ex As Exception
			End Try

			Dim oTemplate As New CLS_Template
			Dim LastLetter As String = oTemplate.GetLastLetter(TemplateId)

			' A template with no recorded letter starts from "A" before it is advanced.
			If String.IsNullOrEmpty(LastLetter) Then
				LastLetter = "A"
			End If

			' The advanced letter is used only as the Letra of a newly created Base numeric field.
			LastLetter = CLS_AlphaNumericCodes.GetNextLetter(LastLetter)

			Dim oBalGeneral As New CLS_GeneralConfigBAL

			Dim gc As EntityObjects.CLS_GeneralConfigInfo = oBalGeneral.GetGeneralConfig

			' Nothing is checked or created unless a schema with at least one column was read and
			' the template id is positive; otherwise the method just returns 0.
			If Not (oData Is Nothing) AndAlso
				oData.Columns.Count > 0 AndAlso
				TemplateId > 0 Then

				sFieldName = "Retencion"
				' For this field the text is "[Retencion] nvarchar(100)", and it is reused both in
				' the script list and in the ALTER TABLE.
				sFieldScr = "[" & sFieldName & "] nvarchar(100)"
				sDocumentacion = "Retencion del Pago"

				' If Retencion and TipoFactor are both missing, sFinalScript grows from
				' "[Retencion] nvarchar(100)" to "[Retencion] nvarchar(100), [TipoFactor]
				' nvarchar(100)"; the IIf keeps a leading comma off the first entry.
				If oData.Columns.Contains(sFieldName) = False Then
					sFinalScript = sFinalScript & IIf(sFinalScript.Trim = "", sFieldScr, ", " & sFieldScr)
				End If

				' The search object carries only the name and template id, which SimpleHelp_FindBy
				' uses as its criteria.
				oField = New CLS_DOC_GRL01
				With oField
					.Nombre = sFieldName
					.Cve_Doc = TemplateId

					' When several records match, only the first is used.
					oDoc = CLS_DOC_GRL01.SimpleHelp_FindBy(oField)
					If oDoc Is Nothing OrElse oDoc.Length = 0 Then
						oField = New CLS_DOC_GRL01
					Else
						oField = oDoc(0)
					End If

					' The outer With still refers to the search object, while this inner block
					' works on whichever record oField now holds, found or new.
					With oField
						.C_Dato = 0
						.Cmp_Binding = ""
						.Coord_X = 5
						.Coord_Y = 20
						.Cve_Doc = TemplateId
						.Dato_Gen = sFieldName
						.O_Dato = "0"c
						.Documentacion = sDocumentacion
						.F_Obs = "0"c
						.Idx_Tab = 4
						.Llave = "No"
						.Longitud = 100
						.Nombre = sFieldName
						.Oculto = "No"
						.Plantilla = TemplateId
						.Rel_Def = "0"c
						.Tab_Bng = 0
						.Tipo_Sec = "E"c
						.Width = 200
						.ActualizaChecka = "Si"
						.Nom_Col = sFieldName

						' Only a record with Id_Dato01 = 0, such as the fresh one created above,
						' leads to the ALTER TABLE and the insert. The ALTER TABLE runs only when
						' the schema check above found no such column.
						If .Id_Dato01 = 0 Then

							Try

								If String.IsNullOrWhiteSpace(sFieldScr) = False AndAlso oData.Columns.Contains(sFieldName) = False Then

									Dim oMaestra = New CLS_MAESTRA With {.ConnectionString = ConnectionString}
									Dim sTableName As String = oMaestra.GetHeaderTableName(BookName)

									' With a resolved table name T, this produces "ALTER TABLE T
									' ADD [Retencion] nvarchar(100)".
									sScript = String.Format("ALTER TABLE {0} ADD {1}", sTableName, sFieldScr)
									SqlHelper.ExecuteNonQuery(sScript, CONFIG.SystemConnectionString, 9999)
								End If
							Catch ex As Exception
								' Only the message text of the original error is kept, after the
								' script and a newline. Because of the throw, the Insert below is
								' skipped, so no definition is saved for a column that failed.
								Throw New Exception(String.Format("Error: Al intentar ejecutar el siguiente script: {0}{1}{2}", sScript, vbNewLine, ex.Message))
							End Try

							' The definition row is written only after the ALTER TABLE has
							' succeeded or been skipped.
							.Insert()
						End If

					End With

				End With

				' TipoFactor follows the same steps as Retencion, with Coord_Y 100.
				sFieldName = "TipoFactor"
				sFieldScr = "[" & sFieldName & "] nvarchar(100)"
				sDocumentacion = "Tipo Factor del Pago"

				If oData.Columns.Contains(sFieldName) = False Then
					sFinalScript = sFinalScript & IIf(sFinalScript.Trim = "", sFieldScr, ", " & sFieldScr)
				End If

				oField = New CLS_DOC_GRL01
				With oField
					.Nombre = sFieldName
					.Cve_Doc = TemplateId

					oDoc = CLS_DOC_GRL01.SimpleHelp_FindBy(oField)
					If oDoc Is Nothing OrElse oDoc.Length = 0 Then
						oField = New CLS_DOC_GRL01
					Else
						oField = oDoc(0)
					End If

					With oField
						.C_Dato = 0
						.Cmp_Binding = ""
						.Coord_X = 5
						.Coord_Y = 100
						.Cve_Doc = TemplateId
						.Dato_Gen = sFieldName
						.O_Dato = "0"c
						.Documentacion = sDocumentacion
						.F_Obs = "0"c
						.Idx_Tab = 4
						.Llave = "No"
						.Longitud = 100
						.Nombre = sFieldName
						.Oculto = "No"
						.Plantilla = TemplateId
						.Rel_Def = "0"c
						.Tab_Bng = 0
						.Tipo_Sec = "E"c
						.Width = 200
						.ActualizaChecka = "Si"
						.Nom_Col = sFieldName

						If .Id_Dato01 = 0 Then

							Try

								' Unlike the Retencion step, no oData check guards this ALTER
								' TABLE, so it runs for every new definition record.
								If String.IsNullOrWhiteSpace(sFieldScr) = False Then

									Dim oMaestra = New CLS_MAESTRA With {.ConnectionString = ConnectionString}
									Dim sTableName As String = oMaestra.GetHeaderTableName(BookName)

									sScript = String.Format("ALTER TABLE {0} ADD {1}", sTableName, sFieldScr)
									SqlHelper.ExecuteNonQuery(sScript, CONFIG.SystemConnectionString, 9999)
								End If
							Catch ex As Exception
								Throw New Exception(String.Format("Error: Al intentar ejecutar el siguiente script: {0}{1}{2}", sScript, vbNewLine, ex.Message))
							End Try

							.Insert()
						End If

					End With

				End With

				' TasaOCuota repeats the text field steps at Coord_Y 120.
				sFieldName = "TasaOCuota"
				sFieldScr = "[" & sFieldName & "] nvarchar(100)"
				sDocumentacion = "Tasa O Cuota del Pago"

				If oData.Columns.Contains(sFieldName) = False Then
					sFinalScript = sFinalScript & IIf(sFinalScript.Trim = "", sFieldScr, ", " & sFieldScr)
				End If

				oField = New CLS_DOC_GRL01
				With oField
					.Nombre = sFieldName
					.Cve_Doc = TemplateId

					oDoc = CLS_DOC_GRL01.SimpleHelp_FindBy(oField)
					If oDoc Is Nothing OrElse oDoc.Length = 0 Then
						oField = New CLS_DOC_GRL01
					Else
						oField = oDoc(0)
					End If

					With oField
						.C_Dato = 0
						.Cmp_Binding = ""
						.Coord_X = 5
						.Coord_Y = 120
						.Cve_Doc = TemplateId
						.Dato_Gen = sFieldName
						.O_Dato = "0"c
						.Documentacion = sDocumentacion
						.F_Obs = "0"c
						.Idx_Tab = 4
						.Llave = "No"
						.Longitud = 100
						.Nombre = sFieldName
						.Oculto = "No"
						.Plantilla = TemplateId
						.Rel_Def = "0"c
						.Tab_Bng = 0
						.Tipo_Sec = "E"c
						.Width = 200
						.ActualizaChecka = "Si"
						.Nom_Col = sFieldName

						If .Id_Dato01 = 0 Then

							Try

								If String.IsNullOrWhiteSpace(sFieldScr) = False Then

									Dim oMaestra = New CLS_MAESTRA With {.ConnectionString = ConnectionString}
									Dim sTableName As String = oMaestra.GetHeaderTableName(BookName)

									sScript = String.Format("ALTER TABLE {0} ADD {1}", sTableName, sFieldScr)
									SqlHelper.ExecuteNonQuery(sScript, CONFIG.SystemConnectionString, 9999)
								End If
							Catch ex As Exception
								Throw New Exception(String.Format("Error: Al intentar ejecutar el siguiente script: {0}{1}{2}", sScript, vbNewLine, ex.Message))
							End Try
							.Insert()
						End If

					End With

				End With

				sFieldName = "Base"
				' Base is numeric, so its column is float, and it is described by a CLS_Doc_Num03
				' record instead of a CLS_DOC_GRL01 one.
				sFieldScr = "[" & sFieldName & "] float"

				If oData.Columns.Contains(sFieldName) = False Then
					sFinalScript = sFinalScript & IIf(sFinalScript.Trim = "", sFieldScr, ", " & sFieldScr)
				End If

				oField03 = New CLS_Doc_Num03
				With oField03
					.Nombre = sFieldName
					.Cve_Doc = TemplateId

					' The lookup for the numeric definition uses the same name and template
					' criteria as the text fields.
					oDoc03 = CLS_Doc_Num03.SimpleHelp_FindBy(oField03)
					' The definition is built and saved only when no record exists. An existing
					' Base record is left as found, whereas the text fields get their properties
					' reassigned.
					If oDoc03 Is Nothing OrElse oDoc03.Length = 0 Then
						oField03 = New CLS_Doc_Num03

						With oField03
							.Cmp_Binding = ""
							.Coord_X = 5
							.Coord_Y = 80
							.Cve_Doc = TemplateId
							.Dato_Num = "Base"
							.DefValue = "0"
							' No description is set for this field, so the field name doubles as
							' its documentation.
							.Documentacion = sFieldName
							.Idx_Tab = 104
							.Letra = LastLetter
							.Llave = "No"
							.Nombre = sFieldName
							.O_Num = "0"c
							.C_Num = "0"
							.Oculto = "No"
							.Plantilla = TemplateId
							.Tab_Bng = 0
							.Tipo_Sec = "E"c
							.Valida = ""
							.Width = 112
							.Nom_Col = sFieldName
							.ActualizaChecka = True

							' The ALTER TABLE and the Insert run only while Id_Num is 0.
							If .Id_Num = 0 Then

								Try

									If String.IsNullOrWhiteSpace(sFieldScr) = False Then
										Dim oMaestra = New CLS_MAESTRA With {.ConnectionString = ConnectionString}
										Dim sTableName As String = oMaestra.GetHeaderTableName(BookName)

										sScript = String.Format("ALTER TABLE {0} ADD {1}", sTableName, sFieldScr)
										SqlHelper.ExecuteNonQuery(sScript, CONFIG.SystemConnectionString, 9999)
									End If
								Catch ex As Exception
									Throw New Exception(String.Format("Error: Al intentar ejecutar el siguiente script: {0}{1}{2}", sScript, vbNewLine, ex.Message))
								End Try
								.Insert()
							End If

						End With

					End If

				End With

				' Impuesto repeats the text field steps at Coord_Y 160, and is the last retention
				' field.
				sFieldName = "Impuesto"
				sFieldScr = "[" & sFieldName & "] nvarchar(100)"
				sDocumentacion = "Impuesto del Pago"

				If oData.Columns.Contains(sFieldName) = False Then
					sFinalScript = sFinalScript & IIf(sFinalScript.Trim = "", sFieldScr, ", " & sFieldScr)
				End If

				oField = New CLS_DOC_GRL01
				With oField
					.Nombre = sFieldName
					.Cve_Doc = TemplateId

					oDoc = CLS_DOC_GRL01.SimpleHelp_FindBy(oField)
					If oDoc Is Nothing OrElse oDoc.Length = 0 Then
						oField = New CLS_DOC_GRL01
					Else
						oField = oDoc(0)
					End If

					With oField
						.C_Dato = 0
						.Cmp_Binding = ""
						.Coord_X = 5
						.Coord_Y = 160
						.Cve_Doc = TemplateId
						.Dato_Gen = sFieldName
						.O_Dato = "0"c
						.Documentacion = sDocumentacion
						.F_Obs = "0"c
						.Idx_Tab = 4
						.Llave = "No"
						.Longitud = 100
						.Nombre = sFieldName
						.Oculto = "No"
						.Plantilla = TemplateId
						.Rel_Def = "0"c
						.Tab_Bng = 0
						.Tipo_Sec = "E"c
						.Width = 200
						.ActualizaChecka = "Si"
						.Nom_Col = sFieldName

						If .Id_Dato01 = 0 Then

							Try

								If String.IsNullOrWhiteSpace(sFieldScr) = False Then

									Dim oMaestra = New CLS_MAESTRA With {.ConnectionString = ConnectionString}
									Dim sTableName As String = oMaestra.GetHeaderTableName(BookName)

									sScript = String.Format("ALTER TABLE {0} ADD {1}", sTableName, sFieldScr)
									SqlHelper.ExecuteNonQuery(sScript, CONFIG.SystemConnectionString, 9999)
								End If
							Catch ex As Exception
								Throw New Exception(String.Format("Error: Al intentar ejecutar el siguiente script: {0}{1}{2}", sScript, vbNewLine, ex.Message))
							End Try
							.Insert()
						End If

					End With

				End With

			End If

			' Every path that does not throw returns 0, so callers get no count of the fields
			' added.
			Return 0

		End Function

		''' <summary>
		''' Same procedure as the retention check, covering only Traslado (Coord_Y 140) and a
		''' numeric Base field (Coord_Y 120).
		''' </summary>
		Private Function CheckFieldsHeaderComPagTras(ByVal BookName As String, ByVal TemplateId As Integer) As Integer
			Dim oData As DataTable = GetHeaderTableSchema(BookName)
			Dim sScript As String
			Dim sFinalScript As String = ""
			Dim sVersion As String
			Dim sFieldScr As String
			Dim sFieldName As String
			Dim sDocumentacion As String
			Dim oDoc() As CLS_DOC_GRL01
			Dim oDoc03() As CLS_Doc_Num03
			Dim oField As CLS_DOC_GRL01
			Dim oField03 As CLS_Doc_Num03

			sScript = "SELECT CAST(SERVERPROPERTY('productversion') AS VARCHAR)"

			Try
				sVersion = CStr(SqlHelper.ExecuteScalar(sScript, CONFIG.SystemConnectionString, 9999))
			Catch ex As Exception
			End Try

			Dim oTemplate As New CLS_Template
			Dim LastLetter As String = oTemplate.GetLastLetter(TemplateId)

			If String.IsNullOrEmpty(LastLetter) Then
				LastLetter = "A"
			End If

			LastLetter = CLS_AlphaNumericCodes.GetNextLetter(LastLetter)

			Dim oBalGeneral As New CLS_GeneralConfigBAL

			Dim gc As EntityObjects.CLS_GeneralConfigInfo = oBalGeneral.GetGeneralConfig

			' The same guard applies: an empty or missing schema, or a template id of 0 or less,
			' leaves the template untouched.
			If Not (oData Is Nothing) AndAlso
				oData.Columns.Count > 0 AndAlso
				TemplateId > 0 Then

				' Traslado is stored as nvarchar(100), like the retention text fields.
				sFieldName = "Traslado"
				sFieldScr = "[" & sFieldName & "] nvarchar(100)"
				sDocumentacion = "Traslado del Pago"

				If oData.Columns.Contains(sFieldName) = False Then
					sFinalScript = sFinalScript & IIf(sFinalScript.Trim = "", sFieldScr, ", " & sFieldScr)
				End If

				oField = New CLS_DOC_GRL01
				With oField
					.Nombre = sFieldName
					.Cve_Doc = TemplateId

					oDoc = CLS_DOC_GRL01.SimpleHelp_FindBy(oField)
					If oDoc Is Nothing OrElse oDoc.Length = 0 Then
						oField = New CLS_DOC_GRL01
					Else
						oField = oDoc(0)
					End If

					With oField
						.C_Dato = 0
						.Cmp_Binding = ""
						.Coord_X = 5
						.Coord_Y = 140
						.Cve_Doc = TemplateId
						.Dato_Gen = sFieldName
						.O_Dato = "0"c
						.Documentacion = sDocumentacion
						.F_Obs = "0"c
						.Idx_Tab = 4
						.Llave = "No"
						.Longitud = 100
						.Nombre = sFieldName
						.Oculto = "No"
						.Plantilla = TemplateId
						.Rel_Def = "0"c
						.Tab_Bng = 0
						.Tipo_Sec = "E"c
						.Width = 200
						.ActualizaChecka = "Si"
						.Nom_Col = sFieldName

						If .Id_Dato01 = 0 Then

							Try

								' No oData check guards this ALTER TABLE, so a new Traslado
								' definition always brings an ALTER attempt.
								If String.IsNullOrWhiteSpace(sFieldScr) = False Then

									Dim oMaestra = New CLS_MAESTRA With {.ConnectionString = ConnectionString}
									Dim sTableName As String = oMaestra.GetHeaderTableName(BookName)

									sScript = String.Format("ALTER TABLE {0} ADD {1}", sTableName, sFieldScr)
									SqlHelper.ExecuteNonQuery(sScript, CONFIG.SystemConnectionString, 9999)
								End If
							Catch ex As Exception
								Throw New Exception(String.Format("Error: Al intentar ejecutar el siguiente script: {0}{1}{2}", sScript, vbNewLine, ex.Message))
							End Try

							.Insert()
						End If

					End With

				End With

				' This Base step matches the retention version except for its vertical position.
				sFieldName = "Base"
				sFieldScr = "[" & sFieldName & "] float"

				If oData.Columns.Contains(sFieldName) = False Then
					sFinalScript = sFinalScript & IIf(sFinalScript.Trim = "", sFieldScr, ", " & sFieldScr)
				End If

				oField03 = New CLS_Doc_Num03
				With oField03
					.Nombre = sFieldName
					.Cve_Doc = TemplateId

					oDoc03 = CLS_Doc_Num03.SimpleHelp_FindBy(oField03)
					' A Base record that already exists for this template is not modified here.
					If oDoc03 Is Nothing OrElse oDoc03.Length = 0 Then
						oField03 = New CLS_Doc_Num03

						With oField03
							.Cmp_Binding = ""
							.Coord_X = 5
							.Coord_Y = 120
							.Cve_Doc = TemplateId
							.Dato_Num = "Base"
							.DefValue = "0"
							.Documentacion = sFieldName
							.Idx_Tab = 104
							.Letra = LastLetter
							.Llave = "No"
							.Nombre = sFieldName
							.O_Num = "0"c
							.C_Num = "0"
							.Oculto = "No"
							.Plantilla = TemplateId
							.Tab_Bng = 0
							.Tipo_Sec = "E"c
							.Valida = ""
							.Width = 112
							.Nom_Col = sFieldName
							.ActualizaChecka = True

							If .Id_Num = 0 Then

								Try

									If String.IsNullOrWhiteSpace(sFieldScr) = False Then
										Dim oMaestra = New CLS_MAESTRA With {.ConnectionString = ConnectionString}
										Dim sTableName As String = oMaestra.GetHeaderTableName(BookName)

										sScript = String.Format("ALTER TABLE {0} ADD {1}", sTableName, sFieldScr)
										SqlHelper.ExecuteNonQuery(sScript, CONFIG.SystemConnectionString, 9999)
									End If
								Catch ex As Exception
									Throw New Exception(String.Format("Error: Al intentar ejecutar el siguiente script: {0}{1}{2}", sScript, vbNewLine, ex.Message))
								End Try
								.Insert()
							End If

						End With

					End If

				End With

			End If

			' Success always yields 0 here as well.
			Return 0
		End Function

		''' <summary>
		''' Returns the header table's column layout without any of its rows.
		''' </summary>
		Public Overloads Function GetHeaderTableSchema(BookName As String) As DataTable
			Dim oData As DataTable = Nothing
			Try

				GetHeaderTableSchema = Nothing

				' A Nothing or whitespace-only book name skips the query, so the result stays
				' Nothing.
				If (BookName Is Nothing = False AndAlso BookName.Trim <> "") Then

					Dim oMaestra As New CLS_MAESTRA
					Dim sTableName As String

					sTableName = oMaestra.GetHeaderTableName(BookName)

					' If the book maps to no header table name, the result likewise stays Nothing
					' instead of the query being run.
					If (sTableName Is Nothing = False AndAlso sTableName.Trim <> "") Then
						' The condition 1>2 is always false, so the query returns zero rows while
						' still filling the column collection that callers test with
						' Columns.Contains.
						oData = SqlHelper.ExecuteDatatable("SELECT * FROM " & sTableName & " WHERE (1>2)", CONFIG.SystemConnectionString)
					End If

				End If

				GetHeaderTableSchema = oData

			Catch ex As Exception
				' Errors from the name lookup or the query propagate to the caller, so the field
				' checks never see a partial schema.
				Throw ex
			End Try
		End Function

	End Class
End Namespace
