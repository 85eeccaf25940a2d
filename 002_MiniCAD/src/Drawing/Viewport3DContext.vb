Namespace MiniCAD.Drawing
    ''' <summary>
    ''' One shared instance for the whole program, like DrawingUnitsContext.
    ''' </summary>
    Module Viewport3DContext

        '---------------------------------------------------------------------------------------
        ''' <summary>
        ''' Viewport3D corrente.
        ''' Nothing se non ne e stata impostata nessuna.
        ''' </summary>
        Public Current As Viewport3D = Nothing

    End Module
End Namespace
