Namespace Global.VELRELIA.Ressources

    ''' <summary>
    ''' Anchor of the embedded resources: the string tables VELRELIA.Ressources.* (Ressources\*.resx)
    ''' and the images VELRELIA.Ressources.lock_ctrl.png and locked3.png are read through
    ''' GetType(Ressources).Assembly.
    ''' </summary>
    Public Class Ressources
    End Class

End Namespace
