' Holds one record of SAT viewer settings as typed properties. Two nested classes give each
' property's database column name (DBField) and screen label (FormField) under the same member
' name as the property. Enums and constants list the coded choices.
Namespace EntityObjects
	Public Class CLS_VisoresSATDataInfo
		Public Property Id As Integer
		Public Property FacturaDireccion As String
		Public Property MetodoDePago As String
		Public Property ConLeyendaFiscalPODEBI As String
		Public Property Regimen As String
		Public Property CFDITipo As String
		Public Property Ejercicio As Integer
		Public Property VisorTipo As String
		''' <summary>
		''' Both dates are nullable, so a record may have no cut-off date or no generation date.
		''' </summary>
		Public Property FechaDeCorte As Nullable(Of Date)
		Public Property FechaDeGeneracion As Nullable(Of Date)

		Public Class DBField
			''' <summary>
			''' Id maps to column NUM_DOC; only FormField uses the text "ID".
			''' </summary>
			Public Const Id As String = "NUM_DOC"
			Public Const FacturaDireccion As String = "FACTURA_DIRECCION"
			Public Const CFDITipo As String = "CFDI_TIPO"
			Public Const Regimen As String = "REGIMEN"
			Public Const MetodoDePago As String = "METODO_DE_PAGO"
			Public Const ConLeyendaFiscalPODEBI As String = "CON_LEYENDA_FISCAL_PODEBI"
			Public Const Ejercicio As String = "EJERCICIO"
			Public Const VisorTipo As String = "VISOR_TIPO"
			Public Const FechaDeCorte As String = "FECHA_CORTE"
			Public Const FechaDeGeneracion As String = "FECHA_GENERACION"
		End Class
		Public Class FormField
			Public Const Id As String = "ID"
			Public Const FacturaDireccion As String = "Consulta de Factura"
			Public Const CFDITipo As String = "Tipo de Comprobante"
			Public Const Regimen As String = "Regimen"
			Public Const MetodoDePago As String = "Método de Pago"
			Public Const ConLeyendaFiscalPODEBI As String = "Con Leyenda Fiscal PODEBI"
			Public Const Ejercicio As String = "Ejercicio Fiscal"
			Public Const VisorTipo As String = "Tipo de Visor"
			Public Const FechaDeCorte As String = "Fecha de Corte"
			Public Const FechaDeGeneracion As String = "Fecha de Generación"
		End Class

		''' <summary>
		''' FacturaDireccionEnum and CFDITipoEnum start at 1, while OrigenSATEnum and TipoVisorEnum
		''' start at 0.
		''' </summary>
		Public Enum FacturaDireccionEnum
			Emitidas = 1
			Recibidas = 2
		End Enum
		Public Enum CFDITipoEnum
			Ingreso = 1
			Egreso = 2
			Pago = 3
		End Enum
		Public Enum OrigenSATEnum
			Clientes = 0
			Proveedores = 1
		End Enum
		''' <summary>
		''' Each text constant matches a RegimenEnum member of the same name, e.g.
		''' GeneralLeyPersonasMorales is "General de Ley Personas Morales" here and 2 there.
		''' </summary>
		Public Structure RegimenStruct
			Private _reservado As Byte
			Public Const Todos As String = "Todos"
			Public Const GeneralLeyPersonasMorales As String = "General de Ley Personas Morales"
			Public Const SinRegimenCFDIv33 As String = "Sin regimen CFDI v 3.3"
		End Structure
		''' <summary>
		''' Value 1 has no member, so a stored 1 converts to no named regime.
		''' </summary>
		Public Enum RegimenEnum
			Todos = 0
			GeneralLeyPersonasMorales = 2
			SinRegimenCFDIv33 = 3
		End Enum
		Public Enum TipoVisorEnum
			RegSimplificadoConfianzaER = 0
			RegGeneral = 1
		End Enum
	End Class
End Namespace
