''' <summary>
''' Declares the public Single motorSpeed, shared across the project.
''' </summary>
Module mdlThorlabsStage
    Public motorSpeed As Single
End Module
