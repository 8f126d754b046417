' A DataGridView that drops mouse and key input while callers mark a binding update as in
' progress, and that logs rather than rethrows an IndexOutOfRangeException raised during mouse
' handling when the bound position looks transient. Callers wrap data-source changes in
' BeginSafeBindingUpdate and EndSafeBindingUpdate, which nest.
Imports System.Windows.Forms

Public Class KaraPlayerSafeDataGridView
    Inherits DataGridView

    ''' <summary>
    ''' Nesting counter; EndSafeBindingUpdate never takes it below zero, so an unmatched End has no
    ''' effect.
    ''' </summary>
    Private BindingUpdateDepth As Integer

    Public Sub BeginSafeBindingUpdate()
        BindingUpdateDepth += 1
    End Sub

    Public Sub EndSafeBindingUpdate()
        If BindingUpdateDepth > 0 Then
            BindingUpdateDepth -= 1
        End If
    End Sub

    Public ReadOnly Property BindingUpdateInProgress As Boolean
        Get
            Return BindingUpdateDepth > 0
        End Get
    End Property

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        ' Input arriving during an update is discarded, not deferred.
        If BindingUpdateInProgress Then Return

        Try
            MyBase.OnMouseDown(e)
        Catch ex As IndexOutOfRangeException When CurrencyPositionIsTransient()
            KaraPlayerDiagnosticsHelper.LogEvent("Suppressed transient DataGridView mouse/binding exception. Grid=" & Name & "; Rows=" & Rows.Count.ToString() & "; Exception=" & ex.Message)
        End Try
    End Sub

    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        If BindingUpdateInProgress Then Return

        MyBase.OnKeyDown(e)
    End Sub

    ''' <summary>
    ''' Returns True when there is no source, no rows, no CurrencyManager, a negative position or
    ''' zero items; an error during the check also counts as transient.
    ''' </summary>
    Private Function CurrencyPositionIsTransient() As Boolean
        Try
            If DataSource Is Nothing OrElse Rows.Count = 0 Then
                Return True
            End If

            Dim manager As CurrencyManager = TryCast(BindingContext(DataSource), CurrencyManager)
            Return manager Is Nothing OrElse manager.Position < 0 OrElse manager.Count = 0
        Catch
            Return True
        End Try
    End Function
End Class
