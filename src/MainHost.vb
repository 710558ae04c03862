''' <summary>
''' The secondary screen windows of the program: backglass, DMD and topper.
''' </summary>
Public Module MainHost
    Public ReadOnly Screens As New ScreenSet()
End Module

''' <summary>
''' Each window is made on first use of its property; the ...Instance fields tell whether it
''' exists without making it.
''' </summary>
Public Class ScreenSet
    Public BackglassInstance As PinballDmdForm
    Public DmdInstance As PinballDmdForm
    Public TopperInstance As PinballDmdForm

    Public ReadOnly Property Backglass As PinballDmdForm
        Get
            If BackglassInstance Is Nothing OrElse BackglassInstance.IsDisposed Then BackglassInstance = New PinballDmdForm()
            Return BackglassInstance
        End Get
    End Property

    Public ReadOnly Property Dmd As PinballDmdForm
        Get
            If DmdInstance Is Nothing OrElse DmdInstance.IsDisposed Then DmdInstance = New PinballDmdForm()
            Return DmdInstance
        End Get
    End Property

    Public ReadOnly Property Topper As PinballDmdForm
        Get
            If TopperInstance Is Nothing OrElse TopperInstance.IsDisposed Then TopperInstance = New PinballDmdForm()
            Return TopperInstance
        End Get
    End Property
End Class
