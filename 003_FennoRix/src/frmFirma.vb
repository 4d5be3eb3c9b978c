' Collects a handwritten signature on a connected pad and saves it as a bitmap, optionally after a
' series of consent screens. A pad session starts when the form is shown or when Start is called:
' ListenSign calls startWizard, which connects, picks a layout from the pad width and draws either
' the signature screen or the welcome screen. Every screen rebuilds the pad display with
' WizCtl.Reset and AddObject, then points the shared Callback at its own handler, so pad button
' events move control from screen to screen. Handlers end the session through scriptCompleted or
' scriptCancelled, which both go through closeWizard, and they record the outcome in objRes and
' p_iRes for Start and the caller.
Imports FlWizCOMLib
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports System.IO


Public Class frmFirma
    ''' <summary>
    ''' Set True once the pad connects and back to False by closeWizard; btnCancel reads it to
    ''' decide whether there is a session to close.
    ''' </summary>
    Private ScriptIsRunning
    ''' <summary>
    ''' One callback object serves the whole session; each screen replaces its EventHandler and
    ''' registers it again, and ListenSign and closeWizard clear it so no earlier handler keeps
    ''' receiving pad events.
    ''' </summary>
    Private Callback As New Florentis.WizardCallback
    ''' <summary>
    ''' Holds the layout chosen in startWizard; its fonts come from initializePad and are disposed
    ''' on the next connect before being replaced.
    ''' </summary>
    Private Pad As structPad
    Private bRes As Integer
    Private sFilPath As String
    Private sSignature As String
    Private sFontFamily As String = "Verdana"
    Private sTitle As String
    Private sWho As String
    Private sWhy As String
    Private bGdpr As Boolean
    ''' <summary>
    ''' Index into m_lstFlags of the consent screen on show; reset to 0 by SignatureGdpr and
    ''' advanced on each Next.
    ''' </summary>
    Private m_iCheckIndex As Integer
    Private m_lstFlags As List(Of clsGdprFlag)
    Private m_objCurrentFlag As clsGdprFlag
    ''' <summary>
    ''' Checkbox state of the current consent screen, cleared when the screen is built and flipped
    ''' on every Check event.
    ''' </summary>
    Private m_bCheck As Boolean

    ''' <summary>
    ''' Stays CANCEL unless scriptCompleted finishes saving the image, which sets ALLOK.
    ''' </summary>
    Public p_iRes As clsSignature.RES = clsSignature.RES.CANCEL
    ''' <summary>
    ''' True only when the session was started through Start; then the completion and cancel paths
    ''' leave the form open for the caller instead of closing it.
    ''' </summary>
    Private m_bSocket As Boolean

    ''' <summary>
    ''' Without the consent arguments bGdpr stays False, so startWizard goes straight to the
    ''' signature screen and m_lstFlags is never read.
    ''' </summary>
    Public Sub New(ByVal sFilPath As String, ByVal sSignature As String, ByVal sFontFamily As String,
                   ByVal sTitle As String, ByVal sWho As String, ByVal sWhy As String)
        InitializeComponent()
        Me.sFilPath = sFilPath
        Me.sSignature = sSignature
        Me.sFontFamily = sFontFamily
        Me.sTitle = sTitle
        Me.sWho = sWho
        Me.sWhy = sWhy

    End Sub

    ''' <summary>
    ''' With bGdpr True the consent screens run first, one per entry of lstFlags, and each entry's
    ''' bAccepted is written into the same list object the caller passed in.
    ''' </summary>
    Public Sub New(ByVal sFilPath As String, ByVal sSignature As String, ByVal sFontFamily As String,
                   ByVal sTitle As String, ByVal sWho As String, ByVal sWhy As String, ByVal bGdpr As Boolean,
                   ByVal lstFlags As List(Of clsGdprFlag))
        InitializeComponent()
        Me.sFilPath = sFilPath
        Me.sSignature = sSignature
        Me.sFontFamily = sFontFamily
        Me.sTitle = sTitle
        Me.sWho = sWho
        Me.sWhy = sWhy
        Me.bGdpr = bGdpr
        Me.m_lstFlags = lstFlags

    End Sub

    ''' <summary>
    ''' Starts listening as soon as the form appears, for callers that show the form rather than
    ''' calling Start.
    ''' </summary>
    Private Sub FormShown() Handles Me.Shown
        Call ListenSign()
    End Sub

    ''' <summary>
    ''' Blocking entry point. It waits until a pad handler, the Cancel button, a failed connection
    ''' or Abort sets objRes, and DoEvents keeps the form and its Cancel button responsive meanwhile.
    ''' </summary>
    Public Sub Start()
        Me.m_bSocket = True
        Me.ListenSign()
        Do While IsNothing(objRes) = True
            Application.DoEvents()

        Loop
    End Sub

    ''' <summary>
    ''' Builds a layout record for one pad size: the three fonts use sFontFamily at the given sizes,
    ''' and the Y values place the signature line and the who and why texts. The caller owns the
    ''' returned fonts.
    ''' </summary>
    Public Function initializePad(ByVal model As String,
                                 ByVal signatureLineY As Integer,
                                 ByVal whoY As Integer,
                                 ByVal whyY As Integer,
                                 ByVal textFontSize As Integer,
                                 ByVal buttonFontSize As Integer,
                                 ByVal signLineSize As Integer,
                                 ByVal buttonWith As Integer) As structPad
        Dim device As New structPad
        device.Model = model
        device.TextFont = New Drawing.Font(sFontFamily, textFontSize, FontStyle.Regular)
        device.ButtonFont = New Drawing.Font(sFontFamily, buttonFontSize, FontStyle.Bold)
        device.SigLineFont = New Drawing.Font(sFontFamily, signLineSize, FontStyle.Regular)
        device.SignatureLineY = signatureLineY
        device.WhoY = whoY
        device.whyY = whyY
        device.buttonWith = buttonWith
        Return device
    End Function

    Private Sub ListenSign()

        print("Attesa Firma...")
        ' Clearing and registering the callback first detaches any handler left from an earlier
        ' screen before a new connect.
        Callback.EventHandler = Nothing
        WizCtl.SetEventHandler(Callback)
        ScriptIsRunning = False
        If ScriptIsRunning = True Then
            print("Si sta già attendendo la firma.")
        Else
            Call startWizard()
        End If
    End Sub

    ''' <summary>
    ''' Holds the id of the pad button that ended the wait, or "Cancel" from Abort, the form's
    ''' Cancel button, or a pad that cannot be used. Start loops while it is Nothing.
    ''' </summary>
    Dim objRes As Object = Nothing


    Private Sub print(ByVal txt)
        ' Appends one line to the status box, moves the caret to the end and scrolls so the newest
        ' line stays visible; Refresh repaints the box at once instead of waiting for the next
        ' paint message.
        txtDisplay.Text = txtDisplay.Text & txt & vbCrLf
        txtDisplay.SelectionStart = txtDisplay.Text.Length
        txtDisplay.ScrollToCaret()
        txtDisplay.Refresh()
    End Sub

    Private Sub btnCancel_Click(sender As System.Object, e As System.EventArgs) Handles btnCancel.Click
        print("Annullamento...")
        ' Only a connected session needs closing; either way the form closes unless Start drives
        ' it, and objRes is set last so Start's loop ends.
        If ScriptIsRunning = True Then
            Call scriptCancelled()
            If Me.m_bSocket = False Then Me.Close()
        Else
            print("Non si sta aspettando alcuna firma.")
            If Me.m_bSocket = False Then Me.Close()
        End If
        objRes = "Cancel"
    End Sub

    ''' <summary>
    ''' The reported pad width selects the layout, and only the widths 396, 640, 800 and 320 are
    ''' recognised; any other width disconnects the pad.
    ''' </summary>
    Private Sub startWizard()
        print("Avvio Tavola...")
        Dim bRes As Boolean
        ' A failed connect sets objRes, so a waiting Start returns instead of looping forever.
        bRes = WizCtl.PadConnect()
        If bRes = True Then
            ScriptIsRunning = True
            print("Tavola: " & WizCtl.PadWidth & " x " & WizCtl.PadHeight)
            ' Fonts from a previous connect are disposed before initializePad replaces them; the
            ' null-conditional calls skip them on the first connect, when the structure is still
            ' empty.
            Pad.TextFont?.Dispose()
            Pad.ButtonFont?.Dispose()
            Pad.SigLineFont?.Dispose()
            ' Example: a 640-wide pad gets the signature line at Y 300, the who and why texts at
            ' 360 and 390, text, button and line fonts of 16, 22 and 32, and buttons 110 wide.
            Select Case WizCtl.PadWidth
                Case 396
                    Pad = initializePad("STU-300", 60, 200, 200, 8, 8, 16, 70)
                Case 640
                    Pad = initializePad("STU-500", 300, 360, 390, 16, 22, 32, 110)
                Case 800
                    Pad = initializePad("STU-520 or STU-530", 300, 360, 390, 16, 22, 32, 110)
                Case 320
                    Pad = initializePad("STU-430 or ePad", 100, 130, 150, 10, 12, 16, 110)
                Case Else
                    print("Nessun device compatibile trovato.")
                    Call closeWizard()
                    objRes = "Cancel"
                    Exit Sub
            End Select
            print(Pad.Model)
            ' The consent screens run only when the constructor received bGdpr True.
            If bGdpr = True Then
                SignatureGdpr()
            Else
                Firma()
            End If
        Else
            print("Impossibile connettersi alla tavola.")
            objRes = "Cancel"
        End If
    End Sub

    ''' <summary>
    ''' An empty sFilPath falls back to sign.bmp beside the executable. A path whose folder is
    ''' missing shows an error, closes the pad and returns, leaving p_iRes as it was.
    ''' </summary>
    Private Sub scriptCompleted()
        print("Salvataggio Firma...")
        Dim sig As Florentis.SigObj = SigCtl.Signature
        Dim sPath As String
        ' Path.GetDirectoryName of a bare file name returns an empty string, which
        ' Directory.Exists reports as missing, so such a name takes the error branch.
        If sFilPath.Length > 0 Then
            If Directory.Exists(Path.GetDirectoryName(sFilPath)) Then
                sPath = sFilPath
            Else
                MessageBox.Show("La path indicata per la firma non esiste.", "Path inesistente.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Call closeWizard()
                Exit Sub
            End If
        Else
            sPath = Application.StartupPath & "/sign.bmp"
        End If
        If File.Exists(sPath) = True Then
            File.Delete(sPath)
        End If
        ' Renders the captured signature into a 200 by 150 image at sPath with a transparent
        ' background.
        sig.RenderBitmap(sPath, 200, 150, "image/bmp", 1.0!, &HFF0000, &HFFFFFF, 0.0!, 0.0!, Florentis.RBFlags.RenderOutputFilename Or Florentis.RBFlags.RenderColor24BPP Or Florentis.RBFlags.RenderBackgroundTransparent Or Florentis.RBFlags.RenderEncodeData Or Florentis.RBFlags.RenderBothSignatureAndImage)
        sig = Nothing

        ' Closing before the resize means the pad is already released if the image step throws.
        Call closeWizard()

        print("Firma Salvata.")
        ' Canvas and original size are both 200 by 150, so both ratios are 1, the offsets are 0
        ' and the image is redrawn unscaled onto a white canvas and saved back as BMP, which fills
        ' the transparent areas with white.
        modGraphicFunc.resizeImage(sPath, 200, 150, 200, 150)
        Me.p_iRes = clsSignature.RES.ALLOK
        If Me.m_bSocket = False Then Me.Close()
    End Sub

    ''' <summary>
    ''' Closes the pad and records CANCEL; objRes is left to the caller, since this method does not
    ''' set it.
    ''' </summary>
    Private Sub scriptCancelled(Optional ByVal bOperator As Boolean = False)
        If bOperator = True Then
            print("Annullato.")
        Else
            print("Cancellato da operatore.")
        End If
        Call closeWizard()
        Me.p_iRes = clsSignature.RES.CANCEL
        If Me.m_bSocket = False Then Me.Close()
    End Sub

    ''' <summary>
    ''' Every ending path goes through here: Reset followed by Display shows a screen with no
    ''' objects before the disconnect, and the callback is cleared so no later event reaches a
    ''' screen handler.
    ''' </summary>
    Private Sub closeWizard()
        print("Chiusura...")
        ScriptIsRunning = False
        WizCtl.Reset()
        WizCtl.Display()
        WizCtl.PadDisconnect()
        Callback.EventHandler = Nothing
        WizCtl.SetEventHandler(Callback)
    End Sub

#Region "Firma"
    ''' <summary>
    ''' Builds the plain signature screen. The 396-wide layout puts the signature-line text on the
    ''' left and stacks the buttons down the right edge; other layouts center it and place Cancel,
    ''' Clear and OK along the bottom.
    ''' </summary>
    Private Sub Firma()
        print("Firma in corso...")
        WizCtl.Reset()
        WizCtl.Font = Pad.TextFont
        WizCtl.AddObject(ObjectType.ObjectText, "txt", "centre", "top", sTitle)
        WizCtl.Font = Pad.SigLineFont
        If Pad.Model = "STU-300" Then
            WizCtl.AddObject(ObjectType.ObjectText, "txt", "left", Pad.SignatureLineY, sSignature)
        Else
            WizCtl.AddObject(ObjectType.ObjectText, "txt", "centre", Pad.SignatureLineY, sSignature)
        End If
        WizCtl.Font = Pad.TextFont
        'Signature Box
        WizCtl.AddObject(ObjectType.ObjectSignature, "Sig", 0, 0, SigCtl.Signature)
        WizCtl.AddObject(ObjectType.ObjectText, "who", "center", Pad.WhoY, sWho)
        WizCtl.AddObject(ObjectType.ObjectText, "why", "center", Pad.whyY, sWhy)

        WizCtl.Font = Pad.ButtonFont

        If Pad.Model = "STU-300" Then
            WizCtl.AddObject(ObjectType.ObjectButton, "Cancel", "right", "top", "Cancel", Pad.buttonWith)
            WizCtl.AddObject(ObjectType.ObjectButton, "Clear", "right", "middle", "Pulisci", Pad.buttonWith)
            WizCtl.AddObject(ObjectType.ObjectButton, "OK", "right", "middle", "OK", Pad.buttonWith)
        Else
            WizCtl.AddObject(ObjectType.ObjectButton, "Cancel", "left", "bottom", "Cancel", Pad.buttonWith)
            WizCtl.AddObject(ObjectType.ObjectButton, "Clear", "center", "bottom", "Pulisci", Pad.buttonWith)
            WizCtl.AddObject(ObjectType.ObjectButton, "OK", "right", "bottom", "OK", Pad.buttonWith)
        End If

        ' The handler is bound after all objects are added and before Display, so presses on this
        ' screen go to Firma_Handler.
        Callback.EventHandler = AddressOf Firma_Handler
        WizCtl.SetEventHandler(Callback)
        WizCtl.Display()
    End Sub

    Private Function Firma_Handler(ByVal clt As Object, ByVal id As Object, ByVal type As Object) As Object
        ' OK stores the id before saving, so Start's wait ends even if scriptCompleted returns
        ' early on a missing folder; Clear only logs here. Any other id also ends the wait, but
        ' without closing the pad.
        If id = "OK" Then
            objRes = id
            Call scriptCompleted()
        ElseIf id = "Clear" Then
            print("Clear")
        ElseIf id = "Cancel" Then

            objRes = id
            Call scriptCancelled()
        Else
            objRes = id
            print("Evento tavola inatteso: " + id)
        End If

        Return Nothing
    End Function
#End Region

#Region "Signature Gdpr"
    ''' <summary>
    ''' Restarts the consent walk at the first flag.
    ''' </summary>
    Private Sub SignatureGdpr()
        m_iCheckIndex = 0
        Call Welcome()
    End Sub


    Private Sub Welcome()
        print("Gestione Check")
        WizCtl.Reset()

        WizCtl.Font = Pad.TextFont
        WizCtl.AddObject(ObjectType.ObjectText, "txt", "centre", "top", sTitle)

        WizCtl.AddObject(ObjectType.ObjectText, "txt", "centre", "middle", "Salve " & sWho & System.Environment.NewLine &
                         "Le verrano poste alcune richieste al consenso per la sua privacy." & System.Environment.NewLine &
                         "La preghiamo di leggere attentamente." & System.Environment.NewLine &
                         "Cliccare su Next per procedere.")

        If Pad.Model = "STU-300" Then
            WizCtl.AddObject(ObjectType.ObjectButton, "Cancel", "right", "top", "Cancel", Pad.buttonWith)
            WizCtl.AddObject(ObjectType.ObjectButton, "Next", "right", "middle", "Next", Pad.buttonWith)
        Else
            WizCtl.AddObject(ObjectType.ObjectButton, "Cancel", "left", "bottom", "Cancel", Pad.buttonWith)
            WizCtl.AddObject(ObjectType.ObjectButton, "Next", "right", "bottom", "Next", Pad.buttonWith)

        End If
        Callback.EventHandler = AddressOf Welcome_Handler
        WizCtl.SetEventHandler(Callback)

        WizCtl.Display()

    End Sub

    Private Function Welcome_Handler(ByVal clt As Object, ByVal id As Object, ByVal type As Object) As Object
        ' An empty flag list skips straight to the signature screen.
        If id = "Next" Then
            If m_iCheckIndex < m_lstFlags.Count Then
                Call GdprCheck()
            Else
                Call FirmaGdpr()
            End If
        ElseIf id = "Cancel" Then
            objRes = id
            Call scriptCancelled()
        Else
            ' Unknown events only log and leave objRes unset, so a waiting Start keeps looping.
            print("Evento tavola inatteso: " + id)
        End If

        Return Nothing
    End Function


    Private Sub GdprCheck()
        print("Gestione Check")
        WizCtl.Reset()
        ' The box starts unchecked on each screen, so a flag counts as accepted only if Check
        ' fired an odd number of times.
        m_bCheck = False
        Dim sConsenso As String = m_lstFlags.Item(m_iCheckIndex).sTextFlag
        ' Consent text longer than 870 characters is cut to its first 870; shorter text passes
        ' through unchanged.
        If Len(sConsenso) > 870 Then sConsenso = sConsenso.Substring(0, 870)
        WizCtl.Font = Pad.TextFont
        WizCtl.AddObject(ObjectType.ObjectCheckbox, "Check", "centre", "middle", sConsenso, Hex(2))
        If Pad.Model = "STU-300" Then
            WizCtl.AddObject(ObjectType.ObjectButton, "Cancel", "right", "top", "Cancel", Pad.buttonWith)
            WizCtl.AddObject(ObjectType.ObjectButton, "Next", "right", "middle", "Next", Pad.buttonWith)
        Else
            WizCtl.AddObject(ObjectType.ObjectButton, "Cancel", "left", "bottom", "Cancel", Pad.buttonWith)
            WizCtl.AddObject(ObjectType.ObjectButton, "Next", "right", "bottom", "Next", Pad.buttonWith)
        End If

        Callback.EventHandler = AddressOf GdprCheck_Handler
        WizCtl.SetEventHandler(Callback)

        WizCtl.Display()
    End Sub

    Private Function GdprCheck_Handler(ByVal clt As Object, ByVal id As Object, ByVal type As Object) As Object
        If id = "Check" Then
            m_bCheck = Not m_bCheck
        ElseIf id = "Cancel" Then
            objRes = id
            Call scriptCancelled()
        ElseIf id = "Next" Then
            ' Example: with two flags, the first Next stores flag 0 and moves to index 1; the
            ' second stores flag 1, reaches index 2, which equals Count, and opens FirmaGdpr.
            m_lstFlags.Item(m_iCheckIndex).bAccepted = m_bCheck
            m_iCheckIndex += 1
            If m_iCheckIndex < m_lstFlags.Count Then
                Call GdprCheck()
            Else
                Call FirmaGdpr()
            End If
        Else
            print("Evento tavola inatteso: " + id)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Same layout as Firma but bound to FirmaGdpr_Handler, so a change to one screen has to
    ''' be copied to the other.
    ''' </summary>
    Private Sub FirmaGdpr()
        print("Firma in corso...")
        WizCtl.Reset()
        WizCtl.Font = Pad.TextFont
        WizCtl.AddObject(ObjectType.ObjectText, "txt", "centre", "top", sTitle)
        WizCtl.Font = Pad.SigLineFont
        If Pad.Model = "STU-300" Then
            WizCtl.AddObject(ObjectType.ObjectText, "txt", "left", Pad.SignatureLineY, sSignature)
        Else
            WizCtl.AddObject(ObjectType.ObjectText, "txt", "centre", Pad.SignatureLineY, sSignature)
        End If
        WizCtl.Font = Pad.TextFont
        'Signature Box
        WizCtl.AddObject(ObjectType.ObjectSignature, "Sig", 0, 0, SigCtl.Signature)
        WizCtl.AddObject(ObjectType.ObjectText, "who", "center", Pad.WhoY, sWho)
        WizCtl.AddObject(ObjectType.ObjectText, "why", "center", Pad.whyY, sWhy)

        WizCtl.Font = Pad.ButtonFont

        If Pad.Model = "STU-300" Then
            WizCtl.AddObject(ObjectType.ObjectButton, "Cancel", "right", "top", "Cancel", Pad.buttonWith)
            WizCtl.AddObject(ObjectType.ObjectButton, "Clear", "right", "middle", "Pulisci", Pad.buttonWith)
            WizCtl.AddObject(ObjectType.ObjectButton, "OK", "right", "middle", "OK", Pad.buttonWith)
        Else
            WizCtl.AddObject(ObjectType.ObjectButton, "Cancel", "left", "bottom", "Cancel", Pad.buttonWith)
            WizCtl.AddObject(ObjectType.ObjectButton, "Clear", "center", "bottom", "Pulisci", Pad.buttonWith)
            WizCtl.AddObject(ObjectType.ObjectButton, "OK", "right", "bottom", "OK", Pad.buttonWith)
        End If

        Callback.EventHandler = AddressOf FirmaGdpr_Handler
        WizCtl.SetEventHandler(Callback)
        WizCtl.Display()
    End Sub

    ''' <summary>
    ''' Same outcomes as Firma_Handler, except that an unexpected id only logs and leaves objRes
    ''' unchanged.
    ''' </summary>
    Private Function FirmaGdpr_Handler(ByVal clt As Object, ByVal id As Object, ByVal type As Object) As Object
        If id = "OK" Then
            objRes = id
            Call scriptCompleted()
        ElseIf id = "Clear" Then
            print("Clear")
        ElseIf id = "Cancel" Then
            objRes = id
            Call scriptCancelled()
        Else
            print("Evento tavola inatteso: " + id)
        End If
        Return Nothing
    End Function
#End Region


    Delegate Sub DelAbort()
    ''' <summary>
    ''' Can be called from any thread: Invoke runs the cancel on the form's own thread, which owns
    ''' the controls, and waits for it to finish.
    ''' </summary>
    Sub Abort()
        If Me.InvokeRequired Then
            Me.Invoke(New DelAbort(AddressOf Handle_Abort))
        Else
            Call Handle_Abort()
        End If
    End Sub

    ''' <summary>
    ''' Sets objRes after closing the pad, which ends a waiting Start with p_iRes at CANCEL.
    ''' </summary>
    Private Sub Handle_Abort()
        Call scriptCancelled()
        objRes = "Cancel"
    End Sub

    ''' <summary>
    ''' Layout data for one pad size, filled by initializePad; Model also decides the button
    ''' placement in every screen.
    ''' </summary>
    Public Structure structPad
        Public Model As String
        Public TextFont As Drawing.Font
        Public ButtonFont As Drawing.Font
        Public SigLineFont As Drawing.Font
        Public SignatureLineY As Integer
        Public WhoY As Integer
        Public whyY As Integer
        Public buttonWith As Integer
    End Structure
End Class
