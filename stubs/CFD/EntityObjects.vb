' Stand-in for the maker's CFDI 4.0 core library (LORVAVEX.CFD.v40.Core): only the members the module uses.
Namespace LORVAVEX.CFD.v40.Core.EntityObjects
    Public Enum eTipodeComprobante
        None
    End Enum
End Namespace
