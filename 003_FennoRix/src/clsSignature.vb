Public Class clsSignature

    ''' <summary>
    ''' Outcome of a signature, read by the caller through frmFirma.p_iRes.
    ''' </summary>
    Public Enum RES
        ALLOK
        CANCEL
    End Enum

End Class
