' Declares an IDisposable class whose Dispose and finalizer release nothing.
Namespace MergedLibs
    Public Class MergedLibs
        Implements IDisposable

        'Dispose Method
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        'Destructor
        Protected Overrides Sub Finalize()
            MyBase.Finalize()
        End Sub

    End Class
End Namespace
