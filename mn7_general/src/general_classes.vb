''' <summary>
''' Holds two single-precision structures, spx with three slots and cls with four; each array stays
''' Nothing until Initialize allocates it, so call Initialize first.
''' </summary>
Public Class general_classes

    Public Structure spx 'single precision
        <VBFixedArray(2)> Public fd() As Single
        Public Sub Initialize()
            ReDim fd(2)
        End Sub
    End Structure

    Public Structure cls 'single precision; clear sky radiation

        <VBFixedArray(3)> Public fd() As Single
        Public Sub Initialize()
            ReDim fd(3)
        End Sub
    End Structure


End Class
