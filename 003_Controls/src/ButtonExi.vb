Option Explicit On
Option Strict On

Partial Public Class ButtonExi

    Dim SPI_SETBEEP As UInt32 = 2

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' Both colours start as SystemColors.Control.
    ''' </summary>
    Private m_BackColorFocusOn As Color = SystemColors.Control
    Public Property BackColorFocusOn() As Color
        Get
            Return m_BackColorFocusOn
        End Get
        Set(ByVal Value As Color)
            m_BackColorFocusOn = Value
        End Set
    End Property

    ''' <summary>
    ''' The designer finds this by name and writes the colour into form code only when it differs
    ''' from SystemColors.Control.
    ''' </summary>
    Private Function ShouldSerializeBackColorFocusOn() As Boolean

        Return Not (BackColorFocusOn.Equals(SystemColors.Control))

    End Function

    Private m_BackColorFocusOff As Color = SystemColors.Control
    Public Property BackColorFocusOff() As Color
        Get
            Return m_BackColorFocusOff
        End Get
        Set(ByVal Value As Color)
            m_BackColorFocusOff = Value
        End Set
    End Property

    Private Function ShouldSerializeBackColorFocusOff() As Boolean

        Return Not (BackColorFocusOff.Equals(SystemColors.Control))

    End Function

    ''' <summary>
    ''' The colour is set before the base call, so GotFocus handlers already see it.
    ''' </summary>
    Protected Overrides Sub OnGotFocus(ByVal e As System.EventArgs)
        Me.BackColor = m_BackColorFocusOn
        MyBase.OnGotFocus(e)
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
        Me.BackColor = m_BackColorFocusOn
        MyBase.OnMouseMove(e)
    End Sub

    Protected Overrides Sub OnLostFocus(ByVal e As System.EventArgs)
        Me.BackColor = m_BackColorFocusOff
        MyBase.OnLostFocus(e)
    End Sub

    ''' <summary>
    ''' This sets the off colour even while the button still has focus, so it stays off until focus
    ''' or the mouse returns.
    ''' </summary>
    Protected Overrides Sub OnMouseLeave(ByVal e As System.EventArgs)
        Me.BackColor = m_BackColorFocusOff
        MyBase.OnMouseLeave(e)
    End Sub

End Class
