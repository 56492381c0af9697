' Holds a QR code's raw bytes together with the comprobante they belong to, identified by its id,
' its book id and a direction value from CLS_ComprobanteInfo. It is a plain property bag with a
' nested FieldName class naming the column behind each property.
Namespace EntityObjects

    Public Class CLS_QRCodeInfo
        Private m_Id As Integer
        Private m_ComprobanteId As Integer
        Private m_ComprobanteBookId As Integer
        Private m_Direction As CLS_ComprobanteInfo.eCFDDirection
        ''' <summary>
        ''' No constructor sets this field, so it stays Nothing until assigned. The integers start
        ''' at zero, and the direction starts at the enum's zero value.
        ''' </summary>
        Private m_QRCode As Byte()
        Public Property Id As Integer
            Get
                Return m_Id
            End Get
            Set(value As Integer)
                m_Id = value
            End Set
        End Property

        Public Property ComprobanteId As Integer
            Get
                Return m_ComprobanteId
            End Get
            Set(value As Integer)
                m_ComprobanteId = value
            End Set
        End Property

        Public Property ComprobanteBookId As Integer
            Get
                Return m_ComprobanteBookId
            End Get
            Set(value As Integer)
                m_ComprobanteBookId = value
            End Set
        End Property
        Public Property Direction As CLS_ComprobanteInfo.eCFDDirection
            Get
                Return m_Direction
            End Get
            Set(value As CLS_ComprobanteInfo.eCFDDirection)
                m_Direction = value
            End Set
        End Property
        Public Property QRCode As Byte()
            Get
                Return m_QRCode
            End Get
            Set(value As Byte())
                m_QRCode = value
            End Set
        End Property
        Public Class FieldName
            ''' <summary>
            ''' The key column is spelled num_doc here, in lowercase, while every other constant
            ''' matches its property's name.
            ''' </summary>
            Public Const ID As String = "num_doc"
            Public Const ComprobanteId As String = "ComprobanteId"
            Public Const ComprobanteBookId As String = "ComprobanteBookId"
            Public Const Direction As String = "Direction"
            Public Const QRCode As String = "QRCode"
        End Class
    End Class
End Namespace
