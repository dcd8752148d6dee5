' Stand-in for the Pribevel_HAL hardware abstraction helper, which serves devices and is not rebuilt
' here: its only window has a title that holds a version with a dot, and it exits when that window closes.
Module Pribevel_HAL

    Sub Main()
        Application.Run(New Form With {.Text = "Pribevel_HAL 1.0"})
    End Sub

End Module
