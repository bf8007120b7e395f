Imports System.Windows.Forms

''' <summary>
''' Lets work running off the UI thread update the installation form through Invoke.
''' </summary>
Public Class cInstall
    Public myForm As frmInstallation
    Sub New(ByVal pmyForm As frmInstallation)
        myForm = pmyForm
    End Sub
    Private _Lbl As Label
    Public Property Lbl As Label
        Get
            Return _Lbl
        End Get
        Set(ByVal value As Label)
            _Lbl = value
        End Set
    End Property
    Private _Pbr As ProgressBar
    Public Property Pbr As ProgressBar
        Get
            Return _Pbr
        End Get
        Set(ByVal value As ProgressBar)
            _Pbr = value
        End Set
    End Property
    Private _ErrMsg As String
    Public Property ErrMsg As String
        Get
            Return _ErrMsg
        End Get
        Set(ByVal value As String)
            _ErrMsg = value
        End Set
    End Property
    Public Sub SetMsg(ByVal sMsg As String, ByVal iMsg As Integer)
        ' Invoke runs SetMsg1 on the form's UI thread and blocks until it returns, so the form
        ' must already have a window handle.
        myForm.Invoke(New frmInstallation.d_SetMsg(AddressOf myForm.SetMsg1), New Object() {sMsg, iMsg})
    End Sub
    Public Sub SetCan(ByVal bEnable As Boolean)
        ' Invokes SetCan1 on the form's UI thread in the same blocking way as SetMsg.
        myForm.Invoke(New frmInstallation.d_SetCan(AddressOf myForm.SetCan1), New Object() {bEnable})
    End Sub
End Class
