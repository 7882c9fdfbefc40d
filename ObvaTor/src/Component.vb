Namespace Global.BackgroundComponent

    ''' <summary>
    ''' A component whose events can be raised on the thread of SynchronizingObject, such as a form.
    ''' </summary>
    Public Class Component
        Inherits System.ComponentModel.Component

        Public Property SynchronizingObject As System.ComponentModel.ISynchronizeInvoke
    End Class
End Namespace
