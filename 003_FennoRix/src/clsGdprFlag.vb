''' <summary>
''' One consent screen of frmFirma: sTextFlag is shown with a checkbox, and bAccepted is set from it
''' when Next is pressed.
''' </summary>
Public Class clsGdprFlag
    Public sTextFlag As String
    Public bAccepted As Boolean
End Class
