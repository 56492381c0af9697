' Defines two data holders for per-period CFDI summary figures keyed by fiscal year (Ejercicio)
' and Periodo. Each class pairs private backing fields with public get/set properties that store
' values exactly as given, with no validation and no computation. Each class also nests two
' classes of string constants whose member names match its properties. One holds an upper-case key
' (FieldName or DBField) and the other a Spanish caption (DisplayName or FormField). The only
' logic is in the RegimenText setter of CLS_VisoresSATInfo, which turns an enum member name into
' readable text.
Namespace EntityObjects
    ''' <summary>
    ''' Holds one row of per-period counts and amounts. Vigentes, Cancelados and Total are Integer
    ''' counts, and the amounts are non-nullable Doubles, so an unset amount reads as 0 and cannot
    ''' be told apart from a real zero.
    ''' </summary>
    Public Class CLS_VisorPortalSATInfo

#Region "Atributos"
        Private _Id As Integer
        Private _Ejercicio As Integer
        ''' <summary>
        ''' Periodo is a String even though its caption reads "Periodo (Mes)". Nothing checks its
        ''' format, so "3" and "03" are kept as different values.
        ''' </summary>
        Private _Periodo As String
        Private _Vigentes As Integer
        Private _Cancelados As Integer
        ''' <summary>
        ''' This Total is an Integer count captioned "Total CFDI", separate from the Double
        ''' _Total_Monetario. It is not derived from _Vigentes and _Cancelados: with those set to 8
        ''' and 2 it still holds whatever was assigned, or 0 by default.
        ''' </summary>
        Private _Total As Integer
        Private _Subtotal As Double
        Private _Descuento As Double
        Private _Total_Monetario As Double
        Private _Retenido_ISR As Double
        Private _Retenido_IVA As Double
        Private _Retenido_IEPS As Double
        ''' <summary>
        ''' _Retenido_Total and _Traslado_Total are stored on their own, not summed from their ISR,
        ''' IVA and IEPS parts, so changing a part leaves the total as it was.
        ''' </summary>
        Private _Retenido_Total As Double
        Private _Traslado_IVA As Double
        Private _Traslado_IEPS As Double
        Private _Traslado_Total As Double
#End Region

#Region "Propiedades"
        Public Property Id As Integer
            Get
                Return _Id
            End Get
            Set(value As Integer)
                _Id = value
            End Set
        End Property

        Public Property Ejercicio As Integer
            Get
                Return _Ejercicio
            End Get
            Set(value As Integer)
                _Ejercicio = value
            End Set
        End Property

        Public Property Periodo As String
            Get
                Return _Periodo
            End Get
            Set(value As String)
                _Periodo = value
            End Set
        End Property

        Public Property Vigentes As Integer
            Get
                Return _Vigentes
            End Get
            Set(value As Integer)
                _Vigentes = value
            End Set
        End Property

        Public Property Cancelados As Integer
            Get
                Return _Cancelados
            End Get
            Set(value As Integer)
                _Cancelados = value
            End Set
        End Property
        Public Property Total As Integer
            Get
                Return _Total
            End Get
            Set(value As Integer)
                _Total = value
            End Set
        End Property

        Public Property Subtotal As Double
            Get
                Return _Subtotal
            End Get
            Set(value As Double)
                _Subtotal = value
            End Set
        End Property

        Public Property Descuento As Double
            Get
                Return _Descuento
            End Get
            Set(value As Double)
                _Descuento = value
            End Set
        End Property

        Public Property Total_Monetario As Double
            Get
                Return _Total_Monetario
            End Get
            Set(value As Double)
                _Total_Monetario = value
            End Set
        End Property

        Public Property Retenido_ISR As Double
            Get
                Return _Retenido_ISR
            End Get
            Set(value As Double)
                _Retenido_ISR = value
            End Set
        End Property

        Public Property Retenido_IVA As Double
            Get
                Return _Retenido_IVA
            End Get
            Set(value As Double)
                _Retenido_IVA = value
            End Set
        End Property

        Public Property Retenido_IEPS As Double
            Get
                Return _Retenido_IEPS
            End Get
            Set(value As Double)
                _Retenido_IEPS = value
            End Set
        End Property

        Public Property Retenido_Total As Double
            Get
                Return _Retenido_Total
            End Get
            Set(value As Double)
                _Retenido_Total = value
            End Set
        End Property

        Public Property Traslado_IVA As Double
            Get
                Return _Traslado_IVA
            End Get
            Set(value As Double)
                _Traslado_IVA = value
            End Set
        End Property

        Public Property Traslado_IEPS As Double
            Get
                Return _Traslado_IEPS
            End Get
            Set(value As Double)
                _Traslado_IEPS = value
            End Set
        End Property

        Public Property Traslado_Total As Double
            Get
                Return _Traslado_Total
            End Get
            Set(value As Double)
                _Traslado_Total = value
            End Set
        End Property
#End Region

#Region "Clases"
        ''' <summary>
        ''' Gives each property a key string under the same member name, so callers can write
        ''' FieldName.Subtotal instead of the literal. Editing a string here changes every lookup
        ''' that uses the constant but does not touch the property.
        ''' </summary>
        Public Class FieldName

            ''' <summary>
            ''' The key for Id is "NUM_DOC", not "ID". "ID" appears only as the display caption.
            ''' </summary>
            Public Const Id As String = "NUM_DOC"
            Public Const Ejercicio As String = "EJERCICIO"
            Public Const Periodo As String = "PERIODO"
            Public Const Vigentes As String = "VIGENTES"
            ''' <summary>
            ''' The key is "CANCELADOS", while CLS_VisoresSATInfo.DBField uses "CANCELADAS" for its
            ''' count, so the two classes' keys cannot be swapped.
            ''' </summary>
            Public Const Cancelados As String = "CANCELADOS"
            ''' <summary>
            ''' "TOTAL" here belongs to the Integer count, and the monetary total has its own key.
            ''' CLS_VisoresSATInfo.DBField reuses "TOTAL" for a Double amount.
            ''' </summary>
            Public Const Total As String = "TOTAL"
            Public Const Subtotal As String = "SUBTOTAL"
            Public Const Descuento As String = "DESCUENTO"
            Public Const Total_Monetario As String = "TOTAL_MONETARIO"
            ''' <summary>
            ''' The retained and transferred keys use RET_ and TRAS_ prefixes. The same strings
            ''' reappear in CLS_VisoresSATInfo.DBField, except "TRAS_IEPS", which that class splits
            ''' into separate base and impuesto keys.
            ''' </summary>
            Public Const Retenido_ISR As String = "RET_ISR"
            Public Const Retenido_IVA As String = "RET_IVA"
            Public Const Retenido_IEPS As String = "RET_IEPS"
            Public Const Retenido_Total As String = "RET_TOTAL"
            Public Const Traslado_IVA As String = "TRAS_IVA"
            Public Const Traslado_IEPS As String = "TRAS_IEPS"
            Public Const Traslado_Total As String = "TRAS_TOTAL"
        End Class

        ''' <summary>
        ''' Holds the Spanish captions for the same members, with the unit in parentheses for
        ''' Ejercicio and Periodo. These strings are display text only and take no part in key
        ''' lookups.
        ''' </summary>
        Public Class DisplayName

            Public Const Id As String = "ID"
            Public Const Ejercicio As String = "Ejercicio (Año)"
            Public Const Periodo As String = "Periodo (Mes)"
            Public Const Vigentes As String = "Vigentes"
            Public Const Cancelados As String = "Cancelados"
            Public Const Total As String = "Total CFDI"
            Public Const Subtotal As String = "Subtotal"
            Public Const Descuento As String = "Descuento"
            Public Const Total_Monetario As String = "Total Monetario"
            Public Const Retenido_ISR As String = "ISR Retenido"
            Public Const Retenido_IVA As String = "IVA Retenido"
            Public Const Retenido_IEPS As String = "IEPS Retenido"
            Public Const Retenido_Total As String = "Total Retenido"
            Public Const Traslado_IVA As String = "IVA Trasladado"
            Public Const Traslado_IEPS As String = "IEPS Trasladado"
            Public Const Traslado_Total As String = "Total Trasladado"
        End Class

#End Region

    End Class
    ''' <summary>
    ''' Holds one summary row described by FacturaDireccion, CFDITipo, Regimen, MetodoDePago and
    ''' ConLeyendaFiscalPODEBI, all kept as Strings. Every count and amount is Nullable, so Nothing
    ''' marks a figure that was never set, apart from 0.
    ''' </summary>
    Public Class CLS_VisoresSATInfo
        ''' <summary>
        ''' Numbering starts at 1, so 0, the default value of an unassigned variable of this type,
        ''' is not a named member.
        ''' </summary>
        Public Enum CFDITipoEnum
            Ingreso = 1
            Egreso = 2
            Pago = 3
        End Enum
        ''' <summary>
        ''' This enum also starts at 1, so 0 names no member.
        ''' </summary>
        Public Enum FacturaDireccionEnum
            Emitidas = 1
            Recibidas = 2
        End Enum
        ''' <summary>
        ''' This enum starts at 0, so an unassigned variable reads as Clientes.
        ''' </summary>
        Public Enum OrigenSATEnum
            Clientes = 0
            Proveedores = 1
        End Enum
        ''' <summary>
        ''' No member has the value 1. RegimenText compares against these members' names, not their
        ''' numbers.
        ''' </summary>
        Public Enum RegimenEnum
            Todos = 0
            GeneralLeyPersonasMorales = 2
            SinRegimenCFDIv33 = 3
        End Enum
        ''' <summary>
        ''' Both this enum and TypeClientRegimenGenerationEnum use 0 for None, so an unassigned
        ''' variable of either type reads as None.
        ''' </summary>
        Public Enum RoundSATEnum
            None = 0
            Up = 1
            Down = 2
        End Enum
        Public Enum TypeClientRegimenGenerationEnum
            None = 0
            Book = 1
            Autogenerate = 2
        End Enum


#Region "Atrbutos"

        Private _Id As Integer
        ''' <summary>
        ''' These descriptive fields are plain Strings, so they accept any text, including either
        ''' the names or the numbers of the enums above.
        ''' </summary>
        Private _FacturaDireccion As String
        Private _CFDITipo As String
        Private _Regimen As String
        Private _MetodoDePago As String
        Private _ConLeyendaFiscalPODEBI As String
        Private _Ejercicio As Integer
        ''' <summary>
        ''' Unlike the Integer _Ejercicio, _Periodo is a String with no format rule.
        ''' </summary>
        Private _Periodo As String
        ''' <summary>
        ''' Counts are Integer? and amounts Double?, so arithmetic on them is lifted. If any operand
        ''' is Nothing the result is Nothing: Vigentes 5 plus an unset Canceladas gives Nothing, not
        ''' 5.
        ''' </summary>
        Private _Canceladas As Integer?
        Private _Vigentes As Integer?
        ''' <summary>
        ''' A separate count captioned "Total de CFDI's", which is never computed from _Vigentes and
        ''' _Canceladas.
        ''' </summary>
        Private _CFDITotal As Integer?
        Private _IngresosCobradosSinImpuestos As Double?
        Private _ImportePagadoSinImpuesto As Double?
        Private _ImportePagado As Double?
        Private _Subtotal As Double?
        Private _Descuento As Double?
        ''' <summary>
        ''' Captioned "Subtotal - Descuento" but only stored. With Subtotal 1000 and Descuento 50 it
        ''' holds 950 only if a caller assigns 950, and otherwise stays Nothing.
        ''' </summary>
        Private _SubtotalNeto As Double?
        Private _Total As Double?
        Private _RetenidoISR As Double?
        Private _RetenidoIVA As Double?
        Private _RetenidoIEPS As Double?
        Private _RetenidoTotal As Double?
        ''' <summary>
        ''' The transferred IVA figures split the base by category and rate: PODEBI, no objeto,
        ''' exento, 0%, 8% and 16%. Tax amounts exist only for 8% and 16%. No property computes an
        ''' impuesto from its base or _TrasladadoIVA from the parts.
        ''' </summary>
        Private _TrasladadoIVABasePODEBI As Double?
        Private _TrasladadoIVABaseNoObjeto As Double?
        Private _TrasladadoIVABaseExento As Double?
        Private _TrasladadoIVABase0 As Double?
        Private _TrasladadoIVABase8 As Double?
        Private _TrasladadoIVABase16 As Double?
        Private _TrasladadoIVAImpuesto8 As Double?
        Private _TrasladadoIVAImpuesto16 As Double?
        Private _TrasladadoIVA As Double?
        Private _TrasladadoIEPSBase As Double?
        Private _TrasladadoIEPSImpuesto As Double?
        ''' <summary>
        ''' _TrasladadoTotal, like _RetenidoTotal, is a stored value rather than a sum of its parts.
        ''' </summary>
        Private _TrasladadoTotal As Double?
        ''' <summary>
        ''' Changes only when the RegimenText setter matches an accepted name, and starts as
        ''' Nothing.
        ''' </summary>
        Private _RegimenText As String

#End Region

#Region "Propiedades"

        Public Property Id() As Integer
            Get
                Return Me._Id
            End Get
            Set(ByVal Value As Integer)
                Me._Id = Value
            End Set
        End Property

        Public Property FacturaDireccion As String
            Get
                Return _FacturaDireccion
            End Get
            Set(value As String)
                _FacturaDireccion = value
            End Set
        End Property

        Public Property CFDITipo As String
            Get
                Return _CFDITipo
            End Get
            Set(value As String)
                _CFDITipo = value
            End Set
        End Property

        Public Property Regimen As String
            Get
                Return _Regimen
            End Get
            Set(value As String)
                _Regimen = value
            End Set
        End Property

        Public Property MetodoDePago As String
            Get
                Return _MetodoDePago
            End Get
            Set(value As String)
                _MetodoDePago = value
            End Set
        End Property

        Public Property ConLeyendaFiscalPODEBI As String
            Get
                Return _ConLeyendaFiscalPODEBI
            End Get
            Set(value As String)
                _ConLeyendaFiscalPODEBI = value
            End Set
        End Property

        Public Property Ejercicio() As Integer
            Get
                Return Me._Ejercicio
            End Get
            Set(ByVal Value As Integer)
                Me._Ejercicio = Value
            End Set
        End Property

        Public Property Periodo As String
            Get
                Return _Periodo
            End Get
            Set(value As String)
                _Periodo = value
            End Set
        End Property

        Public Property Canceladas As Integer?
            Get
                Return _Canceladas
            End Get
            Set(value As Integer?)
                _Canceladas = value
            End Set
        End Property

        Public Property Vigentes As Integer?
            Get
                Return _Vigentes
            End Get
            Set(value As Integer?)
                _Vigentes = value
            End Set
        End Property

        Public Property CFDITotal As Integer?
            Get
                Return _CFDITotal
            End Get
            Set(value As Integer?)
                _CFDITotal = value
            End Set
        End Property

        Public Property IngresosCobradosSinImpuestos() As Double?
            Get
                Return Me._IngresosCobradosSinImpuestos
            End Get
            Set(ByVal Value As Double?)
                Me._IngresosCobradosSinImpuestos = Value
            End Set
        End Property

        Public Property ImportePagadoSinImpuesto() As Double?
            Get
                Return Me._ImportePagadoSinImpuesto
            End Get
            Set(ByVal Value As Double?)
                Me._ImportePagadoSinImpuesto = Value
            End Set
        End Property

        Public Property ImportePagado() As Double?
            Get
                Return Me._ImportePagado
            End Get
            Set(ByVal Value As Double?)
                Me._ImportePagado = Value
            End Set
        End Property

        Public Property Subtotal() As Double?
            Get
                Return Me._Subtotal
            End Get
            Set(ByVal Value As Double?)
                Me._Subtotal = Value
            End Set
        End Property

        Public Property Descuento() As Double?
            Get
                Return Me._Descuento
            End Get
            Set(ByVal Value As Double?)
                Me._Descuento = Value
            End Set
        End Property

        Public Property SubtotalNeto() As Double?
            Get
                Return Me._SubtotalNeto
            End Get
            Set(ByVal Value As Double?)
                Me._SubtotalNeto = Value
            End Set
        End Property

        Public Property Total() As Double?
            Get
                Return Me._Total
            End Get
            Set(ByVal Value As Double?)
                Me._Total = Value
            End Set
        End Property

        Public Property RetenidoISR() As Double?
            Get
                Return Me._RetenidoISR
            End Get
            Set(ByVal Value As Double?)
                Me._RetenidoISR = Value
            End Set
        End Property

        Public Property RetenidoIVA() As Double?
            Get
                Return Me._RetenidoIVA
            End Get
            Set(ByVal Value As Double?)
                Me._RetenidoIVA = Value
            End Set
        End Property

        Public Property RetenidoIEPS() As Double?
            Get
                Return Me._RetenidoIEPS
            End Get
            Set(ByVal Value As Double?)
                Me._RetenidoIEPS = Value
            End Set
        End Property

        Public Property RetenidoTotal() As Double?
            Get
                Return Me._RetenidoTotal
            End Get
            Set(ByVal Value As Double?)
                Me._RetenidoTotal = Value
            End Set
        End Property

        Public Property TrasladadoIVABasePODEBI() As Double?
            Get
                Return Me._TrasladadoIVABasePODEBI
            End Get
            Set(ByVal Value As Double?)
                Me._TrasladadoIVABasePODEBI = Value
            End Set
        End Property

        Public Property TrasladadoIVABaseNoObjeto() As Double?
            Get
                Return Me._TrasladadoIVABaseNoObjeto
            End Get
            Set(ByVal Value As Double?)
                Me._TrasladadoIVABaseNoObjeto = Value
            End Set
        End Property

        Public Property TrasladadoIVABaseExento() As Double?
            Get
                Return Me._TrasladadoIVABaseExento
            End Get
            Set(ByVal Value As Double?)
                Me._TrasladadoIVABaseExento = Value
            End Set
        End Property

        Public Property TrasladadoIVABase0() As Double?
            Get
                Return Me._TrasladadoIVABase0
            End Get
            Set(ByVal Value As Double?)
                Me._TrasladadoIVABase0 = Value
            End Set
        End Property

        Public Property TrasladadoIVABase8() As Double?
            Get
                Return Me._TrasladadoIVABase8
            End Get
            Set(ByVal Value As Double?)
                Me._TrasladadoIVABase8 = Value
            End Set
        End Property

        Public Property TrasladadoIVABase16() As Double?
            Get
                Return Me._TrasladadoIVABase16
            End Get
            Set(ByVal Value As Double?)
                Me._TrasladadoIVABase16 = Value
            End Set
        End Property

        Public Property TrasladadoIVAImpuesto8() As Double?
            Get
                Return Me._TrasladadoIVAImpuesto8
            End Get
            Set(ByVal Value As Double?)
                Me._TrasladadoIVAImpuesto8 = Value
            End Set
        End Property

        Public Property TrasladadoIVAImpuesto16() As Double?
            Get
                Return Me._TrasladadoIVAImpuesto16
            End Get
            Set(ByVal Value As Double?)
                Me._TrasladadoIVAImpuesto16 = Value
            End Set
        End Property

        Public Property TrasladadoIVA() As Double?
            Get
                Return Me._TrasladadoIVA
            End Get
            Set(ByVal Value As Double?)
                Me._TrasladadoIVA = Value
            End Set
        End Property

        Public Property TrasladadoIEPSBase() As Double?
            Get
                Return Me._TrasladadoIEPSBase
            End Get
            Set(ByVal Value As Double?)
                Me._TrasladadoIEPSBase = Value
            End Set
        End Property

        Public Property TrasladadoIEPSImpuesto() As Double?
            Get
                Return Me._TrasladadoIEPSImpuesto
            End Get
            Set(ByVal Value As Double?)
                Me._TrasladadoIEPSImpuesto = Value
            End Set
        End Property

        Public Property TrasladadoTotal() As Double?
            Get
                Return Me._TrasladadoTotal
            End Get
            Set(ByVal Value As Double?)
                Me._TrasladadoTotal = Value
            End Set
        End Property

        ''' <summary>
        ''' The getter returns whatever text the setter last mapped, with no conversion of its own.
        ''' It reads Nothing if no accepted name was ever assigned.
        ''' </summary>
        Public Property RegimenText() As String
            Get
                Return Me._RegimenText
            End Get
            Set(ByVal Value As String)

                ' The incoming string is compared with the enum member's name from ToString, not
                ' with its number. Assigning "GeneralLeyPersonasMorales" stores "General de Ley
                ' Personas Morales", while assigning "2" matches nothing.
                If Value = RegimenEnum.Todos.ToString Then
                    Me._RegimenText = "Todos"
                End If
                ' The three checks are separate Ifs. Because the member names differ, at most one
                ' can match. If none matches, the field keeps its previous value rather than being
                ' cleared, so Nothing or an unknown name leaves it as it was.
                If Value = RegimenEnum.SinRegimenCFDIv33.ToString Then
                    Me._RegimenText = "Sin regimen CFDI v 3.3"
                End If
                If Value = RegimenEnum.GeneralLeyPersonasMorales.ToString Then
                    Me._RegimenText = "General de Ley Personas Morales"
                End If
            End Set
        End Property


#End Region

#Region "Constantes"

        ''' <summary>
        ''' Maps each property to an upper-case key under the same member name. The strings do not
        ''' always mirror the property name: ImportePagadoSinImpuesto uses
        ''' "IMPORTE_PAGADO_SIN_IMPUESTOS" and Id uses "NUM_DOC". Refer to them through the constant
        ''' rather than rebuilding the string.
        ''' </summary>
        Public Class DBField

            Public Const Id As String = "NUM_DOC"
            Public Const FacturaDireccion As String = "FACTURA_DIRECCION"
            Public Const CFDITipo As String = "CFDI_TIPO"
            Public Const Regimen As String = "REGIMEN"
            Public Const MetodoDePago As String = "METODO_DE_PAGO"
            Public Const ConLeyendaFiscalPODEBI As String = "CON_LEYENDA_FISCAL_PODEBI"
            Public Const Ejercicio As String = "EJERCICIO"
            Public Const Periodo As String = "PERIODO"
            Public Const Canceladas As String = "CANCELADAS"
            Public Const Vigentes As String = "VIGENTES"
            Public Const CFDITotal As String = "CFDI_TOTAL"
            Public Const IngresosCobradosSinImpuestos As String = "INGRESOS_COBRADOS_SIN_IMPUESTOS"
            Public Const ImportePagadoSinImpuesto As String = "IMPORTE_PAGADO_SIN_IMPUESTOS"
            Public Const ImportePagado As String = "IMPORTE_PAGADO"
            Public Const Subtotal As String = "SUBTOTAL"
            Public Const Descuento As String = "DESCUENTO"
            Public Const SubtotalNeto As String = "SUBTOTAL_NETO"
            Public Const Total As String = "TOTAL"
            Public Const RetenidoISR As String = "RET_ISR"
            Public Const RetenidoIVA As String = "RET_IVA"
            Public Const RetenidoIEPS As String = "RET_IEPS"
            Public Const RetenidoTotal As String = "RET_TOTAL"
            Public Const TrasladadoIVABasePODEBI As String = "TRAS_IVA_BASE_PODEBI"
            Public Const TrasladadoIVABaseNoObjeto As String = "TRAS_IVA_BASE_NO_OBJETO"
            Public Const TrasladadoIVABaseExento As String = "TRAS_IVA_BASE_EXENTO"
            Public Const TrasladadoIVABase0 As String = "TRAS_IVA_BASE_0"
            Public Const TrasladadoIVABase8 As String = "TRAS_IVA_BASE_8"
            Public Const TrasladadoIVABase16 As String = "TRAS_IVA_BASE_16"
            Public Const TrasladadoIVAImpuesto8 As String = "TRAS_IVA_IMPUESTO_8"
            Public Const TrasladadoIVAImpuesto16 As String = "TRAS_IVA_IMPUESTO_16"
            Public Const TrasladadoIVA As String = "TRAS_IVA"
            Public Const TrasladadoIEPSBase As String = "TRAS_IEPS_BASE"
            Public Const TrasladadoIEPSImpuesto As String = "TRAS_IEPS_IMPUESTO"
            Public Const TrasladadoTotal As String = "TRAS_TOTAL"
        End Class

        ''' <summary>
        ''' Holds the Spanish captions for the same members. The SubtotalNeto caption, "Subtotal -
        ''' Descuento", is the only place in the class that states what that figure means.
        ''' </summary>
        Public Class FormField

            Public Const Id As String = "ID"
            Public Const FacturaDireccion As String = "Consulta de Factura"
            Public Const CFDITipo As String = "Tipo de Comprobante"
            Public Const Regimen As String = "Regimen"
            Public Const MetodoDePago As String = "Método de Pago"
            Public Const ConLeyendaFiscalPODEBI As String = "Con Leyenda Fiscal PODEBI"
            Public Const Ejercicio As String = "Ejercicio Fiscal"
            Public Const Periodo As String = "Periodo"
            Public Const Canceladas As String = "Canceladas"
            Public Const Vigentes As String = "Vigentes"
            Public Const CFDITotal As String = "Total de CFDI's"
            Public Const IngresosCobradosSinImpuestos As String = "Ingresos cobrados sin impuestos"
            Public Const ImportePagadoSinImpuesto As String = "Importe pagado sin impuestos"
            Public Const ImportePagado As String = "Importe Pagado"
            Public Const Subtotal As String = "Subtotal"
            Public Const Descuento As String = "Descuento"
            Public Const SubtotalNeto As String = "Subtotal - Descuento"
            Public Const Total As String = "Total"
            Public Const RetenidoISR As String = "Impuestos retenidos ISR"
            Public Const RetenidoIVA As String = "Impuestos retenidos IVA"
            Public Const RetenidoIEPS As String = "Impuestos retenidos IEPS"
            Public Const RetenidoTotal As String = "Total impuestos retenidos"
            Public Const TrasladadoIVABasePODEBI As String = "Impuestos trasladados IVA base PODEBI"
            Public Const TrasladadoIVABaseNoObjeto As String = "Impuestos trasladados IVA base no objeto"
            Public Const TrasladadoIVABaseExento As String = "Impuestos trasladados IVA base exento"
            Public Const TrasladadoIVABase0 As String = "Impuestos trasladados IVA base 0%"
            Public Const TrasladadoIVABase8 As String = "Impuestos trasladados IVA base 8%"
            Public Const TrasladadoIVABase16 As String = "Impuestos trasladados IVA base 16%"
            Public Const TrasladadoIVAImpuesto8 As String = "Impuestos trasladados IVA impuesto 8%"
            Public Const TrasladadoIVAImpuesto16 As String = "Impuestos trasladados IVA impuesto 16%"
            Public Const TrasladadoIVA As String = "Impuestos trasladados IVA"
            Public Const TrasladadoIEPSBase As String = "Impuestos trasladados IEPS base"
            Public Const TrasladadoIEPSImpuesto As String = "Impuestos trasladados IEPS impuesto"
            Public Const TrasladadoTotal As String = "Total impuestos trasladados"

        End Class

#End Region


    End Class
End Namespace
