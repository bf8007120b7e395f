''' <summary>
''' One installable component.
''' </summary>
Public Interface IInstall
    Function Create(ByRef clsInstall As cInstall) As Boolean
End Interface
