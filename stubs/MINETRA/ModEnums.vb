' Stands in for the host's eBook field kinds (MINETRA CoreFoundation eBOOK ModEnums) and its field/value pair (Common CLS_FieldValues).
Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer

    Public Module ModEnums
        ''' <summary>The kinds of a book value; the many names callers use share the numbers of six kinds.</summary>
        Public Enum FieldType
            Text = 0 : Cadena = 0 : [String] = 0 : TypeText = 0 : [Char] = 0 : Texto = 0 : Varchar = 0 : FldTypeString = 0
            Alfanumerico = 0 : eString = 0 : STRING_FIELD = 0 : Normal = 0 : Caracteres = 0 : TipoChar = 0 : StringType = 0
            Str = 0 : SimpleText = 0 : AlphaNumericType = 0 : TextoMedio = 0
            [Date] = 1 : DateTime = 1 : Fecha = 1 : DATE_FIELD = 1 : DateTimeType = 1 : DTime = 1
            Numeric = 2 : Numerico = 2 : NUMERO = 2 : NUMERIC_FIELD = 2 : ftExtended = 2 : [Decimal] = 2 : Money = 2
            TypeNumeric = 2 : Number = 2 : DoublePrecision = 2 : Numericos = 2
            Int = 3 : Entero = 3 : FldTypeLong = 3 : IntegerType = 3 : EnteroLargo = 3 : _Integer = 3 : eInteger = 3
            TipoBoolean = 4 : LogType = 4 : Booleano = 4
            MEMO_FIELD = 5 : Memo = 5 : NText = 5
        End Enum
    End Module

End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer

    ''' <summary>One column name and the value to write to it.</summary>
    Public Class CLS_FieldValues
        Public Property FieldName As String
        Public Property Value As Object
        Public Property FieldType As eBOOK.DataLayer.ModEnums.FieldType

        Public Sub New(FieldName As String, Value As Object, Optional FieldType As eBOOK.DataLayer.ModEnums.FieldType = eBOOK.DataLayer.ModEnums.FieldType.Text)
            Me.FieldName = FieldName
            Me.Value = Value
            Me.FieldType = FieldType
        End Sub
    End Class

End Namespace
