''' <summary>
''' Test helper: answers the modal dialogs (MessageBox and the library's forms) that a job opens on the
''' test's own thread. Each answer is applied, in order, to the next modal form that shows; the text of
''' every answered form (caption and message) is kept in Seen.
''' </summary>
Public Class DialogAnswerer
    Implements IDisposable

    Private WithEvents mTimer As New Timer With {.Interval = 50}
    Private ReadOnly mAnswers As New Queue(Of Action(Of Form))
    Private ReadOnly mDone As New HashSet(Of Form)
    Public ReadOnly Seen As New List(Of String)

    Public Sub New(ParamArray answers() As Action(Of Form))
        For Each a In answers
            mAnswers.Enqueue(a)
        Next
        mTimer.Start()
    End Sub

    ''' <summary>An answer that clicks the button whose text (without "&amp;") is strButton.</summary>
    Public Shared Function Click(ByVal strButton As String) As Action(Of Form)
        Return Sub(frm)
                   Dim btn = AllControls(frm).OfType(Of Button).First(Function(b) b.Text.Replace("&", "") = strButton)
                   btn.PerformClick()
               End Sub
    End Function

    Public Shared Function AllControls(ByVal ctl As Control) As IEnumerable(Of Control)
        Dim lst As New List(Of Control)
        For Each c As Control In ctl.Controls
            lst.Add(c)
            lst.AddRange(AllControls(c))
        Next
        Return lst
    End Function

    Private Sub mTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles mTimer.Tick
        For Each frm As Form In Application.OpenForms.Cast(Of Form).ToList()
            If frm.Visible AndAlso frm.Modal AndAlso Not mDone.Contains(frm) Then
                mDone.Add(frm)
                Seen.Add(frm.Text & "|" & MessageText(frm))
                If mAnswers.Count > 0 Then
                    ' Applied after this tick returns: Mono fires no tick while one runs, so a dialog
                    ' that the answer opens would never be answered.
                    frm.BeginInvoke(mAnswers.Dequeue(), frm)
                Else
                    frm.DialogResult = DialogResult.Cancel
                End If
                Exit For
            End If
        Next
    End Sub

    ''' <summary>The message of a MessageBox (Mono keeps it in a private field), else the labels' text.</summary>
    Private Shared Function MessageText(ByVal frm As Form) As String
        Dim fld = frm.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        If fld IsNot Nothing Then Return CStr(fld.GetValue(frm))
        Return String.Join(" ", AllControls(frm).OfType(Of Label).Select(Function(l) l.Text))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        mTimer.Stop()
        mTimer.Dispose()
    End Sub

End Class
