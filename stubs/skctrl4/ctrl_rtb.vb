' Stand-in for skctrl4.dll (ctrl_rtb): a RichTextBox whose background follows ReadOnly.
Imports System.Drawing
Imports System.Windows.Forms

Namespace skctrl4

    ''' <summary>
    ''' Either color setter and each ReadOnly change call ApplyBackColor, which sets BackColor to
    ''' BackColorDefault when read-only, else EditBackColor.
    ''' </summary>
    Public Class ctrl_rtb
        Inherits RichTextBox

        Private mBackColorDefault As Color = SystemColors.Control
        Private mEditBackColor As Color = SystemColors.Window

        ''' <summary>
        ''' Background while ReadOnly.
        ''' </summary>
        Public Property BackColorDefault() As Color
            Get
                Return mBackColorDefault
            End Get
            Set(ByVal Value As Color)
                mBackColorDefault = Value
                ApplyBackColor()
            End Set
        End Property

        ''' <summary>
        ''' Background while editable.
        ''' </summary>
        Public Property EditBackColor() As Color
            Get
                Return mEditBackColor
            End Get
            Set(ByVal Value As Color)
                mEditBackColor = Value
                ApplyBackColor()
            End Set
        End Property

        Protected Overrides Sub OnReadOnlyChanged(ByVal e As EventArgs)
            ApplyBackColor()
            MyBase.OnReadOnlyChanged(e)
        End Sub

        Private Sub ApplyBackColor()
            If Me.ReadOnly Then
                Me.BackColor = mBackColorDefault
            Else
                Me.BackColor = mEditBackColor
            End If
        End Sub

    End Class

End Namespace
