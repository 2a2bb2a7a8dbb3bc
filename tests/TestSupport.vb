Imports System.IO
Imports System.Threading

''' <summary>
''' Shared test plumbing: a fresh temporary folder, and an answerer for the message boxes that the
''' code under test shows (it records each box's caption and text and closes it).
''' </summary>
Public Module TestSupport
    Public Function NewTempFolder() As String
        Dim strPath As String = Path.Combine(Path.GetTempPath(), "hvs-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(strPath)
        Return strPath
    End Function

    ''' <summary>
    ''' Runs the action on the calling thread while a timer closes every message box it opens.
    ''' Returns "caption: text" of each box, in order, and "Unhandled: message" of each exception that
    ''' reaches the message loop (without a handler Mono's WinForms would exit the application).
    ''' </summary>
    Public Function AnswerMessageBoxes(ByVal action As Action, Optional ByVal answer As DialogResult = DialogResult.OK) As List(Of String)
        Dim lstSeen As New List(Of String)
        Dim tmr As New System.Windows.Forms.Timer With {.Interval = 50}
        AddHandler tmr.Tick, Sub()
                                 For Each frm As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                     If frm.GetType().Name = "MessageBoxForm" Then
                                         Dim fld = frm.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                                         lstSeen.Add(frm.Text & ": " & CStr(fld?.GetValue(frm)))
                                         frm.DialogResult = answer
                                         frm.Close()
                                     End If
                                 Next
                             End Sub
        Dim onUnhandled As New Threading.ThreadExceptionEventHandler(Sub(sender, e) lstSeen.Add("Unhandled: " & e.Exception.Message))
        AddHandler Application.ThreadException, onUnhandled
        tmr.Start()
        Try
            action()
        Finally
            tmr.Stop()
            tmr.Dispose()
            RemoveHandler Application.ThreadException, onUnhandled
        End Try
        Return lstSeen
    End Function

    ''' <summary>
    ''' Raises a shown form's Activated event, as the window manager does. Mono's X11 driver raises it
    ''' only when a window manager reports the active window, and Xvfb runs none.
    ''' </summary>
    Public Sub RaiseActivated(ByVal frm As Form)
        GetType(Form).GetMethod("OnActivated", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(frm, {EventArgs.Empty})
    End Sub
End Module
