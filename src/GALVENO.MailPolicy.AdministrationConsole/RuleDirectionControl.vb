''' <summary>
''' One check box per message direction; RuleDirection combines the checked ones (bindable through
''' RuleDirectionChanged).
''' </summary>
Public Class RuleDirectionControl
    Inherits UserControl

    Public Event RuleDirectionChanged As EventHandler
    ''' <summary>
    ''' Keyed by direction flag. The same flag sits in each box's Tag, so the handler can map a box
    ''' back to its flag.
    ''' </summary>
    Private ReadOnly boxes As New Dictionary(Of MessageDirection, CheckBox)
    Private _direction As MessageDirection
    ''' <summary>
    ''' True while the setter pushes a value into the boxes, so the CheckedChanged events this
    ''' raises are ignored instead of re-entering the setter.
    ''' </summary>
    Private updating As Boolean

    Public Sub New()
        Dim directions = {MessageDirection.Routed, MessageDirection.ExternallyReceived, MessageDirection.InternallyReceived, MessageDirection.ExternallySent, MessageDirection.InternallySent}
        Dim texts = {"Routed", "Externally received", "Internally received", "Externally sent", "Internally sent"}
        For i = 0 To directions.Length - 1
            Dim box As New CheckBox With {.Text = texts(i), .Dock = DockStyle.Top, .Height = 22, .Tag = directions(i)}
            AddHandler box.CheckedChanged, AddressOf Box_CheckedChanged
            boxes(directions(i)) = box
            Controls.Add(box)
        Next
    End Sub

    Public Property RuleDirection As MessageDirection
        Get
            Return _direction
        End Get
        Set(value As MessageDirection)
            _direction = value
            updating = True
            For Each pair In boxes
                ' A box is checked only when every bit of its flag is set in value. For example,
                ' Routed Or ExternallySent checks those two boxes and clears the other three.
                pair.Value.Checked = (value And pair.Key) = pair.Key
            Next
            updating = False
            ' Raised on every set, even when the value is unchanged, and so once per box toggle.
            RaiseEvent RuleDirectionChanged(Me, EventArgs.Empty)
        End Set
    End Property

    Private Sub Box_CheckedChanged(sender As Object, e As EventArgs)
        If updating Then Return
        Dim box = DirectCast(sender, CheckBox)
        Dim flag = DirectCast(box.Tag, MessageDirection)
        ' A toggle adds or removes only that box's flag and keeps the others. Assigning through
        ' the property re-syncs all the boxes and raises the event.
        RuleDirection = If(box.Checked, _direction Or flag, _direction And Not flag)
    End Sub
End Class
