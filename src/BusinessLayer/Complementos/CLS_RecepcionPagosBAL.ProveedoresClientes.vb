' Seeds configuration records for payment receipts and also passes two queries through to
' _RecepcionPagosDAO. One method registers five launcher buttons for an integrator configuration.
' A second registers a consult report with one mandatory UUID question. A third loads or creates
' the subset identified by m_DefaultSubsetCode3 and fills it with the processes from
' Conf_ProcesosPagos. That subset links header rows to detail rows through UUID and UUIDP, using
' report Ids looked up by name, so those reports must exist before the subset is created.
Imports System.IO
Imports System.Xml
Imports DevExpress.XtraEditors.Popup
Imports LORVAVEX.MINETRA.Core.ProcesosVarios
Imports LORVAVEX.MINETRA.Core.Variables.CFDI
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.Services.Classes
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.Services.Classes.Security
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.Language
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer.CFDI
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer.SQLHelper
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer.Complementos
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer.NominaCFDI
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.Variables
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.Variables.Complementos
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.Variables.Complementos.Pagos
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.Variables.Conciliador
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.Variables.SignatureConsulting
Imports LORVAVEX.MINETRA.Satelites.Cifrado.Core.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Cifrado.Core.VariablesSAT
Imports LORVAVEX.PROCNASA.[GLOBAL]
Imports LORVAVEX.PROCNASA.XML
Imports LORVAVEX.PROCNASA.XML.Schemas
Imports LORVAVEX.PROCNASA.XML.Schemas.CFDI
Imports LORVAVEX.PROCNASA.XML.Schemas.VariablesSAT

Namespace BusinessLayer.Complementos
Partial Public Class CLS_RecepcionPagosBAL

	''' <summary>
	''' Handles five buttons ("Visualizar Pago", "Ver XML", "Descargar XML", "Descargar PDF",
	''' "Visualizar Factura") in the same way: look the button up, then write it when it is missing
	''' or disabled. Each button gets Order 1 to 5 and its own icon resource. An IntegradorId of
	''' zero or less skips everything. No statement assigns the Boolean result.
	''' </summary>
	Public Function AddBotonesVisualesToSubsetPagosProveedoresClientes(ByVal IntegradorId As Integer, ByVal satellite As Integer) As Boolean
		Dim pathFileName As String = ""
		Dim Id As Integer = 0
		If IntegradorId > 0 Then
			Dim bsButton = New CLS_Button
			Dim cache = New CLS_ButtonInfo
			cache = New CLS_ButtonInfo

			Dim ButonInfoCol = bsButton.FindBy(cache)
			'Si NO existe lo podemos crear, para que siempre este.
			cache = New CLS_ButtonInfo

			' These four fields (configuration, program, section, prompt) are the lookup key
			' passed to FindBy. The later record is built on the same object, so the key values
			' are carried into the save.
			cache.IdConfiguracion = IntegradorId
			With cache
                .ProgramName = enumModule.Polizas.ToString
                .ProgramSectionName = CLS_ButtonInfo.eSectionProgramName.Facturacion.ToString
				.Prompt = "Visualizar Pago"
			End With
			ButonInfoCol = bsButton.FindBy(cache)

			' Rewrites the button when FindBy returns nothing, an empty list, or a first match
			' with Enabled = False. A first match that is enabled is left untouched here.
			If ButonInfoCol Is Nothing OrElse ButonInfoCol.Count <= 0 OrElse (ButonInfoCol IsNot Nothing AndAlso ButonInfoCol.Count > 0 AndAlso ButonInfoCol(0).Enabled = False) Then
				With cache
					If ButonInfoCol IsNot Nothing AndAlso ButonInfoCol.Count > 0 Then
						' Puts the Id of the disabled match on the record passed to Save. Without
						' a match, Id keeps the value of a fresh CLS_ButtonInfo.
						.Id = ButonInfoCol(0).Id
					End If
					.IdConfiguracion = IntegradorId
                    .ProgramName = enumModule.Polizas.ToString
                    .ProgramSectionName = CLS_ButtonInfo.eSectionProgramName.Facturacion.ToString
					.Prompt = "Visualizar Pago"
					.MinetraOptionType = CLS_OptionTypeInfo.eMinetraElement.Comprobantes
					.Description = "Mediante esta opción usted podrá visualizar el Pago."
					' IIf evaluates both branches and returns Object. Any satellite other than
					' eSatellite.Guardata points the button at AuditaNET.exe.
					.ExeFullPath = IIf(satellite = eSatellite.Guardata, "Guardata.exe", "AuditaNET.exe")
					' The argument string is stored literally. Across the buttons only the verb
					' and the trailing &-token change, for example VERPAGO with &UUID here, or
					' VERXMLPAGOS with &NUM_DOC for "Ver XML".
					.ExeParameters = "&USR &PASS VERPAGO &UUID"
					.OptionTypeId = eCFDIVersion.v3_3
					.Order = 1
					.ProcessType = CLS_ButtonInfo.eType.App
					.Enabled = True
				End With

				' The icon path is recorded only when the resource path is non-empty and the file
				' exists on disk. Otherwise the button is saved with no IconPath.
				pathFileName = GetResourceIcon_Path("BtnTimbRet")
				If Not String.IsNullOrEmpty(pathFileName) AndAlso System.IO.File.Exists(pathFileName) Then
					cache.IconPath = pathFileName
				End If

				'Grabamos el Boton
				Id = bsButton.Save(cache)
				' The upload needs the Id returned by Save, so it must come after the save. It
				' repeats the existence check because the file is read from pathFileName.
				If Not String.IsNullOrEmpty(pathFileName) AndAlso System.IO.File.Exists(pathFileName) Then
					bsButton.UploadIconImageFile(Id, pathFileName, gUsuario.Iniciales)
				End If
			End If

			cache = New CLS_ButtonInfo

			cache.IdConfiguracion = IntegradorId
			With cache
                .ProgramName = enumModule.Polizas.ToString
                .ProgramSectionName = CLS_ButtonInfo.eSectionProgramName.Facturacion.ToString
				.Prompt = "Ver XML"
			End With
			ButonInfoCol = bsButton.FindBy(cache)

			If ButonInfoCol Is Nothing OrElse ButonInfoCol.Count <= 0 OrElse (ButonInfoCol IsNot Nothing AndAlso ButonInfoCol.Count > 0 AndAlso ButonInfoCol(0).Enabled = False) Then
				With cache
					If ButonInfoCol IsNot Nothing AndAlso ButonInfoCol.Count > 0 Then
						.Id = ButonInfoCol(0).Id
					End If
					.IdConfiguracion = IntegradorId
                    .ProgramName = enumModule.Polizas.ToString
                    .ProgramSectionName = CLS_ButtonInfo.eSectionProgramName.Facturacion.ToString
					.Prompt = "Ver XML"
					.MinetraOptionType = CLS_OptionTypeInfo.eMinetraElement.Comprobantes
					.Description = "Mediante esta opción usted podrá visualizar el XML de Pago."
					.ExeFullPath = IIf(satellite = eSatellite.Guardata, "Guardata.exe", "AuditaNET.exe")
					.ExeParameters = "&USR &PASS VERXMLPAGOS &NUM_DOC"
					.OptionTypeId = eCFDIVersion.v3_3
					.Order = 2
					.ProcessType = CLS_ButtonInfo.eType.App
					.Enabled = True
				End With

				pathFileName = GetResourceIcon_Path("BtnVerXML")
				If Not String.IsNullOrEmpty(pathFileName) AndAlso System.IO.File.Exists(pathFileName) Then
					cache.IconPath = pathFileName
				End If

				'Grabamos el Boton
				Id = bsButton.Save(cache)
				If Not String.IsNullOrEmpty(pathFileName) AndAlso System.IO.File.Exists(pathFileName) Then
					bsButton.UploadIconImageFile(Id, pathFileName, gUsuario.Iniciales)
				End If
			End If

			cache = New CLS_ButtonInfo

			cache.IdConfiguracion = IntegradorId
			With cache
                .ProgramName = enumModule.Polizas.ToString
                .ProgramSectionName = CLS_ButtonInfo.eSectionProgramName.Facturacion.ToString
				.Prompt = "Descargar XML"
			End With
			ButonInfoCol = bsButton.FindBy(cache)

			If ButonInfoCol Is Nothing OrElse ButonInfoCol.Count <= 0 OrElse (ButonInfoCol IsNot Nothing AndAlso ButonInfoCol.Count > 0 AndAlso ButonInfoCol(0).Enabled = False) Then
				With cache
					If ButonInfoCol IsNot Nothing AndAlso ButonInfoCol.Count > 0 Then
						.Id = ButonInfoCol(0).Id
					End If
					.IdConfiguracion = IntegradorId
                    .ProgramName = enumModule.Polizas.ToString
                    .ProgramSectionName = CLS_ButtonInfo.eSectionProgramName.Facturacion.ToString
					.Prompt = "Descargar XML"
					.MinetraOptionType = CLS_OptionTypeInfo.eMinetraElement.Comprobantes
					.Description = "Mediante esta opción usted podrá Descargar el XML del Pago."
					.ExeFullPath = IIf(satellite = eSatellite.Guardata, "Guardata.exe", "AuditaNET.exe")
					.ExeParameters = "&USR &PASS EXPORTARXMLPAGOS &UUID"
					.OptionTypeId = eCFDIVersion.v3_3
					.Order = 3
					.ProcessType = CLS_ButtonInfo.eType.App
					.Enabled = True
				End With

				pathFileName = GetResourceIcon_Path("BtnExpXML")
				If Not String.IsNullOrEmpty(pathFileName) AndAlso System.IO.File.Exists(pathFileName) Then
					cache.IconPath = pathFileName
				End If

				'Grabamos el Boton
				Id = bsButton.Save(cache)
				If Not String.IsNullOrEmpty(pathFileName) AndAlso System.IO.File.Exists(pathFileName) Then
					bsButton.UploadIconImageFile(Id, pathFileName, gUsuario.Iniciales)
				End If
			End If

			cache = New CLS_ButtonInfo

			cache.IdConfiguracion = IntegradorId
			With cache
                .ProgramName = enumModule.Polizas.ToString
                .ProgramSectionName = CLS_ButtonInfo.eSectionProgramName.Facturacion.ToString
				.Prompt = "Descargar PDF"
			End With
			ButonInfoCol = bsButton.FindBy(cache)

			If ButonInfoCol Is Nothing OrElse ButonInfoCol.Count <= 0 OrElse (ButonInfoCol IsNot Nothing AndAlso ButonInfoCol.Count > 0 AndAlso ButonInfoCol(0).Enabled = False) Then
				With cache
					If ButonInfoCol IsNot Nothing AndAlso ButonInfoCol.Count > 0 Then
						.Id = ButonInfoCol(0).Id
					End If
					.IdConfiguracion = IntegradorId
                    .ProgramName = enumModule.Polizas.ToString
                    .ProgramSectionName = CLS_ButtonInfo.eSectionProgramName.Facturacion.ToString
					.Prompt = "Descargar PDF"
					.MinetraOptionType = CLS_OptionTypeInfo.eMinetraElement.Comprobantes
					.Description = "Mediante esta opción usted podrá exportar el PDF de las retenciones generadas."
					.ExeFullPath = IIf(satellite = eSatellite.Guardata, "Guardata.exe", "AuditaNET.exe")
					.ExeParameters = "&USR &PASS EXPORTARPDFPAGOS &UUID"
					.OptionTypeId = eCFDIVersion.v3_3
					.Order = 4
					.ProcessType = CLS_ButtonInfo.eType.App
					.Enabled = True
				End With

				pathFileName = GetResourceIcon_Path("BtnExpPDF")
				If Not String.IsNullOrEmpty(pathFileName) AndAlso System.IO.File.Exists(pathFileName) Then
					cache.IconPath = pathFileName
				End If

				'Grabamos el Boton
				Id = bsButton.Save(cache)
				If Not String.IsNullOrEmpty(pathFileName) AndAlso System.IO.File.Exists(pathFileName) Then
					bsButton.UploadIconImageFile(Id, pathFileName, gUsuario.Iniciales)
				End If
			End If
			cache = New CLS_ButtonInfo

			cache.IdConfiguracion = IntegradorId
			With cache
                .ProgramName = enumModule.Polizas.ToString
                .ProgramSectionName = CLS_ButtonInfo.eSectionProgramName.Facturacion.ToString
				.Prompt = "Visualizar Factura"
			End With
			ButonInfoCol = bsButton.FindBy(cache)

			If ButonInfoCol Is Nothing OrElse ButonInfoCol.Count <= 0 OrElse (ButonInfoCol IsNot Nothing AndAlso ButonInfoCol.Count > 0 AndAlso ButonInfoCol(0).Enabled = False) Then
				With cache
					If ButonInfoCol IsNot Nothing AndAlso ButonInfoCol.Count > 0 Then
						.Id = ButonInfoCol(0).Id
					End If
					.IdConfiguracion = IntegradorId
                    .ProgramName = enumModule.Polizas.ToString
                    .ProgramSectionName = CLS_ButtonInfo.eSectionProgramName.Facturacion.ToString
					.Prompt = "Visualizar Factura"
					.MinetraOptionType = CLS_OptionTypeInfo.eMinetraElement.Comprobantes
					.Description = "Mediante esta opción usted podrá visualizar el Pago."
					.ExeFullPath = IIf(satellite = eSatellite.Guardata, "Guardata.exe", "AuditaNET.exe")
					' Appends a flag to the arguments, "0" for Guardata and "1" otherwise. For
					' example, with satellite = eSatellite.Guardata the stored string is "&USR
					' &PASS VERFACTURA &UUID 0".
					.ExeParameters = "&USR &PASS VERFACTURA &UUID " & IIf(satellite = eSatellite.Guardata, "0", "1")
					.OptionTypeId = eCFDIVersion.v3_3
					.Order = 5
					.ProcessType = CLS_ButtonInfo.eType.App
					.Enabled = True
				End With

				pathFileName = GetResourceIcon_Path("RPT")
				If Not String.IsNullOrEmpty(pathFileName) AndAlso System.IO.File.Exists(pathFileName) Then
					cache.IconPath = pathFileName
				End If

				'Grabamos el Boton
				Id = bsButton.Save(cache)
				If Not String.IsNullOrEmpty(pathFileName) AndAlso System.IO.File.Exists(pathFileName) Then
					bsButton.UploadIconImageFile(Id, pathFileName, gUsuario.Iniciales)
				End If
			Else
				' Only "Visualizar Factura" has this branch. When enabled matches exist, each one
				' gets its argument string rewritten and saved again, so the trailing flag follows
				' the satellite passed in this call. The other four buttons keep whatever
				' arguments they already had.
				For Each x In ButonInfoCol
					x.ExeParameters = "&USR &PASS VERFACTURA &UUID " & IIf(satellite = eSatellite.Guardata, "0", "1")
					Id = bsButton.Save(x)
				Next
			End If
		End If

	End Function

	''' <summary>
	''' The UUIDs string is passed to the DAO unchanged.
	''' </summary>
	Public Function GetComprobantesByUUIDs(UUIDs As String) As DataTable
		Return _RecepcionPagosDAO.GetComprobantesByUUIDs(UUIDs)
	End Function

	Public Function GetReportePAGRec() As Integer
		Try
			Dim reportBal = New CLS_ReportBAL
			Dim reportName = "ValidaNET_PagosRecibidas"
			Dim InfoRep As CLS_ReportInfo = reportBal.GetReport(reportName)
			If InfoRep Is Nothing OrElse InfoRep.Id <= 0 Then
				InfoRep = New CLS_ReportInfo
			End If
			With InfoRep
				.Name = reportName
				.Description = reportName
				.ReportType = CLS_ReportInfo.eReportType.Consult
				.SQLStatement = _RecepcionPagosDAO.QueryRepPagosRecibidos()
			End With
			Dim _RepPreguntaInfoCol = New List(Of CLS_ReportQuestionInfo)

			Dim infoRepPreg As New CLS_ReportQuestionInfo
			Dim infoRepPreg1 As New CLS_ReportQuestionInfo
			Dim infoRepPreg2 As New CLS_ReportQuestionInfo
			With infoRepPreg
				.FilterName = "@UUID"
				.FilterPrompt = "UUID"
				.FieldType = "TEXTO"
				.CompareOperator = "Igual a"
				.Obligatorio = True
			End With
			_RepPreguntaInfoCol.Add(infoRepPreg)

			Dim Id As Integer
			' The report and its question are saved only when ActualizarPorChk is True on the info
			' object. Otherwise Id stays 0.
			If InfoRep.ActualizarPorChk Then Id = reportBal.Save(InfoRep, _RepPreguntaInfoCol)

			' A report that already has a positive Id returns that Id even when the save ran. For
			' example, an existing report with Id 12 returns 12, while a new report returns
			' whatever Save produced, or 0 when it was not saved.
			If InfoRep.Id > 0 Then Return InfoRep.Id Else Return Id

		Catch ex As Exception

		End Try

	End Function

	''' <summary>
	''' Returns the subset for m_DefaultSubsetCode3, repairing it or creating it as needed. It
	''' returns Nothing only when the subset does not exist and the header report
	''' "Pagos-Subconjunto_AlmacenDrogas" has no positive Id.
	''' </summary>
	Public Function GetOrCreateSubsetAlmacenDrogas() As CLS_SubsetInfo
		Dim dReturn As CLS_SubsetInfo = Nothing
		Dim bsSubset As New CLS_SubSet

		Dim SubsetAlmacenDrogas As CLS_SubsetInfo = bsSubset.GetSubSetConfiguration(m_DefaultSubsetCode3)
		If SubsetAlmacenDrogas IsNot Nothing Then
			Dim ReportBS As New CLS_ReportBAL
			' Or evaluates both operands, so Processes is read even when the relationship field is
			' empty. It has no null check, which means a loaded subset must carry a list. Either
			' condition alone triggers a repair and a save.
			If SubsetAlmacenDrogas.Processes.Count = 0 Or String.IsNullOrEmpty(SubsetAlmacenDrogas.RelationShipFieldEnc) Then
				' The detail report Id is looked up on every repair but is used only in the branch
				' below, when the header relationship field is empty.
				Dim reportEncId = ReportBS.GetId("Fact_Pagos-Subconjunto_AlmacenDrogas")
				Dim Pagos = New List(Of CLS_SubsetProcessInfo)
				Pagos = Conf_ProcesosPagos()
				' Processes are appended only to an empty list, so a subset that already has
				' processes gets no duplicates from Conf_ProcesosPagos.
				If SubsetAlmacenDrogas.Processes.Count = 0 Then
					For Each x In Pagos
						SubsetAlmacenDrogas.Processes.Add(x)
					Next
				End If
				If String.IsNullOrEmpty(SubsetAlmacenDrogas.RelationShipFieldEnc) Then
					SubsetAlmacenDrogas.SourceDetail = True
					SubsetAlmacenDrogas.SourceIdDetail = reportEncId
					SubsetAlmacenDrogas.SourceTypeDetail = CLS_SubsetInfo.eSubSetSourceType.Query
					' Header rows are matched to detail rows by comparing the header's UUID field
					' with the detail's UUIDP field.
					SubsetAlmacenDrogas.RelationShipFieldEnc = "UUID"
					SubsetAlmacenDrogas.RelationShipFieldDet = "UUIDP"
				End If
				' The Id returned by Save replaces the subset's Id, and the updated subset is what
				' the method returns.
				SubsetAlmacenDrogas.Id = bsSubset.Save(SubsetAlmacenDrogas)
			End If
			dReturn = SubsetAlmacenDrogas
		Else
			Dim ReportBS As New CLS_ReportBAL
			' The header report and the detail report use different names. The detail name is the
			' same one used in the repair path above.
			Dim ReportEncId = ReportBS.GetId("Pagos-Subconjunto_AlmacenDrogas")
			Dim ReportDetId = ReportBS.GetId("Fact_Pagos-Subconjunto_AlmacenDrogas")
			'Si encontro el reporte definimos los parametros del subconjunto de Pagos emitidos a proveedores.
			If ReportEncId > 0 Then
				' Only ReportEncId was checked before this point. ReportDetId is stored as
				' SourceIdDetail exactly as GetId returned it.
				SubsetAlmacenDrogas = New CLS_SubsetInfo
				' A new list is assigned before anything is added, because a fresh CLS_SubsetInfo
				' is given no list before this line.
				SubsetAlmacenDrogas.Processes = New List(Of CLS_SubsetProcessInfo)
				SubsetAlmacenDrogas.AllowEdit = False
				SubsetAlmacenDrogas.AllowNew = False
				SubsetAlmacenDrogas.Code = m_DefaultSubsetCode3
				SubsetAlmacenDrogas.DisplayEmailButton = False
				SubsetAlmacenDrogas.DisplayExcelButton = True
				SubsetAlmacenDrogas.DisplayPreviewButton = True
				' The subset is read-only for users, since AllowEdit and AllowNew are off, but it
				' allows selecting several rows and exporting to Excel.
				SubsetAlmacenDrogas.MultiSelect = True
				SubsetAlmacenDrogas.SourceId = ReportEncId
				SubsetAlmacenDrogas.SourceType = CLS_SubsetInfo.eSubSetSourceType.Query
				SubsetAlmacenDrogas.Title = "Pagos Emitidos Almacen de Drogas"
				SubsetAlmacenDrogas.SourceDetail = True
				SubsetAlmacenDrogas.SourceIdDetail = ReportDetId
				SubsetAlmacenDrogas.SourceTypeDetail = CLS_SubsetInfo.eSubSetSourceType.Query
				SubsetAlmacenDrogas.RelationShipFieldEnc = "UUID"
				SubsetAlmacenDrogas.RelationShipFieldDet = "UUIDP"
				Dim Pagos = New List(Of CLS_SubsetProcessInfo)
				Pagos = Conf_ProcesosPagos()
				For Each x In Pagos
					SubsetAlmacenDrogas.Processes.Add(x)
				Next
				' The new subset is saved before being returned, so a later call finds it through
				' GetSubSetConfiguration and takes the first branch.
				SubsetAlmacenDrogas.Id = bsSubset.Save(SubsetAlmacenDrogas)
				dReturn = SubsetAlmacenDrogas
			Else
				dReturn = Nothing
			End If
		End If
		Return dReturn
	End Function

	''' <summary>
	''' Both dates are passed to the DAO unchanged, and any range handling is left to the DAO.
	''' </summary>
	Public Function GetComprobantesPagoByFechas(FHAINI As Date, FHAFIN As Date) As System.Data.DataTable
		Return _RecepcionPagosDAO.GetComprobantesPagoByFechas(FHAINI, FHAFIN)
	End Function

End Class
End Namespace
