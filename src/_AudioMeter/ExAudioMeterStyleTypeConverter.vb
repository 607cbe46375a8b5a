Namespace _AudioMeter

    ''' <summary>
    ''' Shows ExAudioMeterStyle in the property grid as a node that expands into its settings.
    ''' </summary>
    Public Class ExAudioMeterStyleTypeConverter
        Inherits System.ComponentModel.ExpandableObjectConverter
    End Class

End Namespace
