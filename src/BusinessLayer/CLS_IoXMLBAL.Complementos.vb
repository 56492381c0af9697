' Strips CFDI complement content from invoice XML held in CLS_ComprobanteInfo.CFDXML, and reads a
' fiscal stamp UUID from a file. ConservarPagos and RemoveComplementosNode each parse CFDXML into
' an XmlDocument and walk the root's children. They remove complement children and per-concept
' ComplementoConcepto nodes, then write the edited XML back into the same object. Both return True
' early when a payment or payroll complement is found, and in that case leave CFDXML unchanged.
' GetUUID runs RemoveAddendaNode and RemoveComplementosNode on the file's text, then reads the
' UUID from the TimbreFiscalDigital table of ActualDataSet.
Imports System.Data
Imports System.IO
Imports System.Xml
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports MinetraLogic
Imports System.Linq
Imports System.Xml.XPath
Imports System.Xml.Linq

Namespace BusinessLayer
Partial Public Class CLS_IoXMLBAL

	''' <summary>
	''' Returns True as soon as a pago10:Pago or pagos10:Pago child appears under the complement.
	''' Otherwise it rewrites CFDXML without the complement children and falls through to the
	''' default False.
	''' </summary>
	Public Function ConservarPagos(ByRef ComprobanteInfo As CLS_ComprobanteInfo) As Boolean

		Try

			If Not ComprobanteInfo Is Nothing AndAlso Not String.IsNullOrEmpty(ComprobanteInfo.CFDXML) Then

				Dim XMLDocument As New XmlDocument
				XMLDocument.LoadXml(ComprobanteInfo.CFDXML)

				Dim root As XmlNode = XMLDocument.DocumentElement

				If Not root Is Nothing Then

					'remover la adenda
					Dim node As XmlNode
					For Each node In root.ChildNodes

						' Names are compared as case-insensitive substrings, so any node name that
						' contains CFDI:COMPLEMENTO in any case matches.
						If InStr(node.Name.ToString.ToUpper, "cfdi:Complemento".ToUpper) > 0 AndAlso node.HasChildNodes Then

							Dim Addendanode As XmlNode
							' The child list is copied with ToList first, so RemoveChild does not
							' alter the list being walked.
							For Each Addendanode In node.ChildNodes.Cast(Of XmlNode)().ToList()

								If InStr(Addendanode.Name.ToString.ToUpper, "pago10:Pago".ToUpper) > 0 _
								 Or InStr(Addendanode.Name.ToString.ToUpper, "pagos10:Pago".ToUpper) > 0 Then
									' Children removed before the Pago was reached are dropped
									' only from the in-memory document, because CFDXML is not
									' rewritten on this path.
									Return True
								Else
									node.RemoveChild(Addendanode)

								End If

							Next

						End If

						If InStr(node.Name.ToString.ToUpper, "cfdi:Conceptos".ToUpper) > 0 AndAlso node.HasChildNodes Then

							Dim ChildNode1 As XmlNode
							For Each ChildNode1 In node.ChildNodes

								If InStr(ChildNode1.Name.ToString.ToUpper, "cfdi:Concepto".ToUpper) > 0 Then
									Dim ChildNode2 As XmlNode
									For Each ChildNode2 In ChildNode1.ChildNodes

										If InStr(ChildNode2.Name.ToString.ToUpper, "cfdi:ComplementoConcepto".ToUpper) > 0 Then
											ChildNode1.RemoveChild(ChildNode2)

										End If
									Next


								End If

							Next
						End If

					Next

				Else
					Throw New Exception("El XML no es válido.")

				End If

				Dim sw As New StringWriter()
				Dim xtw As New System.Xml.XmlTextWriter(sw)

				XMLDocument.WriteTo(xtw)

				' The serialized document replaces the caller's text, so later steps see the
				' stripped XML.
				ComprobanteInfo.CFDXML = sw.ToString()
			Else
				Throw New System.Exception("No recibí todos los parámetros para ejecutar esta función.")

			End If


		Catch ex As System.Exception

			' Every failure reaches the caller as a plain Exception whose message is this fixed
			' prefix plus the original text. This includes the two messages thrown above.
			Dim errorMessage As String = String.Format("CLS_AddendaBAL.DeleteAddendaNodeFromCFD: {0}", ex.Message)
			Console.WriteLine(errorMessage)
			Throw New System.Exception(errorMessage)

		End Try
	End Function


	Public Function RemoveComplementosNode(ByRef ComprobanteInfo As CLS_ComprobanteInfo) As Boolean

		Try

			If Not ComprobanteInfo Is Nothing AndAlso Not String.IsNullOrEmpty(ComprobanteInfo.CFDXML) Then

				Dim XMLDocument As New XmlDocument
				XMLDocument.LoadXml(ComprobanteInfo.CFDXML)

				Dim root As XmlNode = XMLDocument.DocumentElement

				If Not root Is Nothing Then

					'remover la adenda
					Dim node As XmlNode
					For Each node In root.ChildNodes

						If InStr(node.Name.ToString.ToUpper, "cfdi:Complemento".ToUpper) > 0 AndAlso node.HasChildNodes Then
							' The inner sweep repeats once for each child present when the loop
							' starts, because VB evaluates the upper bound only once.
							For i As Integer = 1 To node.ChildNodes.Count

								Dim Addendanode As XmlNode
								For Each Addendanode In node.ChildNodes


									' A payroll complement ends the method with True and leaves
									' CFDXML as it was.
									If (InStr(Addendanode.Name.ToString.ToUpper, "nomina:Nomina".ToUpper) Or InStr(Addendanode.Name.ToString.ToUpper, "nomina12:Nomina".ToUpper) > 0) Then
										Return True
									ElseIf Not (InStr(Addendanode.Name.ToString.ToUpper, "tfd:TimbreFiscalDigital".ToUpper) > 0 Or InStr(Addendanode.Name.ToString.ToUpper, "TimbreFiscalDigital".ToUpper) > 0) Then
										node.RemoveChild(Addendanode)

									End If

								Next

							Next
						End If

						If InStr(node.Name.ToString.ToUpper, "cfdi:Conceptos".ToUpper) > 0 AndAlso node.HasChildNodes Then

							Dim ChildNode1 As XmlNode
							For Each ChildNode1 In node.ChildNodes

								If InStr(ChildNode1.Name.ToString.ToUpper, "cfdi:Concepto".ToUpper) > 0 Then
									Dim ChildNode2 As XmlNode
									For Each ChildNode2 In ChildNode1.ChildNodes

										If InStr(ChildNode2.Name.ToString.ToUpper, "cfdi:ComplementoConcepto".ToUpper) > 0 Or InStr(ChildNode2.Name.ToString.ToUpper, "ComplementoConcepto".ToUpper) > 0 Then
											ChildNode1.RemoveChild(ChildNode2)

										End If
									Next


								End If

							Next
						End If

					Next

				Else
					Throw New Exception("El XML no es válido.")

				End If

				Dim sw As New StringWriter()
				Dim xtw As New System.Xml.XmlTextWriter(sw)

				XMLDocument.WriteTo(xtw)

				ComprobanteInfo.CFDXML = sw.ToString()
			Else
				Throw New System.Exception("No recibí todos los parámetros para ejecutar esta función.")

			End If


		Catch ex As System.Exception

			Dim errorMessage As String = String.Format("CLS_AddendaBAL.DeleteAddendaNodeFromCFD: {0}", ex.Message)
			Console.WriteLine(errorMessage)
			Throw New System.Exception(errorMessage)

		End Try
	End Function

	''' <summary>
	''' Returns the UUID, or Nothing if IsValid rejects the file or if any step throws, including
	''' the missing-stamp case below.
	''' </summary>
	Public Overridable Function GetUUID(FilePath As String) As String

		Dim UUID As String = String.Empty

		Try
			'se leen el xml lo pasamos a cadena
			Dim comprobanteXml As CLS_ComprobanteInfo = New CLS_ComprobanteInfo()
			' The two Replace calls turn the two-character mis-decoded sequences back into ü and Ü
			' before the text is parsed.
			comprobanteXml.CFDXML = ReadTextFile(FilePath, Nothing).Replace("Ã¼", "ü").Replace("Ãœ", "Ü")

			'quitamos la adenda
			RemoveAddendaNode(comprobanteXml)
			RemoveComplementosNode(comprobanteXml)

			'se vuelve a meter a un dataset el xml 
			Dim sr As StringReader = New StringReader(comprobanteXml.CFDXML)
			Dim ds As DataSet = New DataSet()
			ds.ReadXml(sr)

			If Not Me.IsValid(FilePath) Then Return Nothing

			Dim x As XDocument = Linq.XDocument.Load(FilePath)

			If Not x Is Nothing Then

				If ActualDataSet.Tables.Contains("TimbreFiscalDigital") Then

					' Only the first row of the stamp table is read.
					UUID = ActualDataSet.Tables("TimbreFiscalDigital").Rows(0)("UUID")

				Else
					Throw New Exception("El XML no tiene Timbre Fiscal Digital")
				End If
			End If

		Catch ex As Exception
			Return Nothing
		End Try
		Return UUID
	End Function

End Class
End Namespace
