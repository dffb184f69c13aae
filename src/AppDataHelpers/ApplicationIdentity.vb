Namespace AppDataHelpers
''' <summary>
''' The program's company and product names, which name its data folder.
''' </summary>
Module ApplicationIdentity
    Friend ReadOnly Property Info As ApplicationServices.AssemblyInfo
        Get
            Return My.Application.Info
        End Get
    End Property
End Module
End Namespace
