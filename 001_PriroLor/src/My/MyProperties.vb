' Exposes My.Computer as one ServerComputer created with the module, so every access returns that
' same instance.
Namespace My

    <HideModuleName()> _
    Friend Module MyProperties

        Private myComputer As New Microsoft.VisualBasic.Devices.ServerComputer()

        <System.ComponentModel.Design.HelpKeyword("My.Computer")> _
        Friend ReadOnly Property Computer As Microsoft.VisualBasic.Devices.ServerComputer
            Get
                Return myComputer
            End Get
        End Property

    End Module
End Namespace
