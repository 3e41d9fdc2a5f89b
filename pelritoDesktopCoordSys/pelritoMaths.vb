Public Module pelritoMaths
    Public Class dPT
        Public X As Double
        Public Y As Double
    End Class
    Public Class dPT3d
        Public X As Double
        Public Y As Double
        Public Z As Double
    End Class
    Public Class dRECT3d
        Public pLL As dPT3d
        Public pUR As dPT3d
    End Class
End Module
