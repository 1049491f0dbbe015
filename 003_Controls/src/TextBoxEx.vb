Option Explicit On
Option Strict On

Public Class TextBoxEx
    Inherits System.Windows.Forms.TextBox

    ''' <summary>
    ''' The back colour it had before it took focus, given back when focus leaves.
    ''' </summary>
    Private m_BackColorFocusOff As Color

    Private m_BackColorFocusOn As Color = SystemColors.Window
    Public Property BackColorFocusOn() As Color
        Get
            Return m_BackColorFocusOn
        End Get
        Set(ByVal Value As Color)
            m_BackColorFocusOn = Value
        End Set
    End Property

    Private Function ShouldSerializeBackColorFocusOn() As Boolean

        Return Not (BackColorFocusOn.Equals(SystemColors.Window))

    End Function

    Protected Overrides Sub OnGotFocus(ByVal e As System.EventArgs)
        m_BackColorFocusOff = Me.BackColor
        Me.BackColor = m_BackColorFocusOn
        MyBase.OnGotFocus(e)
    End Sub

    Protected Overrides Sub OnLostFocus(ByVal e As System.EventArgs)
        Me.BackColor = m_BackColorFocusOff
        MyBase.OnLostFocus(e)
    End Sub

End Class
