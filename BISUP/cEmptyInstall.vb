''' <summary>
''' Implements IInstall with a Create that does nothing and returns False.
''' </summary>
Public Class cEmptyInstall
    Implements IInstall

    Public Function Create(ByRef clsInstall As cInstall) As Boolean Implements IInstall.Create


    End Function

    
End Class
