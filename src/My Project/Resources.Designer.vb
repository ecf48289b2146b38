Namespace My.Resources

    ''' <summary>
    ''' The program's embedded resources: the CA certificates that Program.vb adds, as DER bytes.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("FiskalizacijaCheck.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property RDCca() As Byte()
            Get
                Return CType(ResourceManager.GetObject("RDCca"), Byte())
            End Get
        End Property

        Friend ReadOnly Property FinaRootCA() As Byte()
            Get
                Return CType(ResourceManager.GetObject("FinaRootCA"), Byte())
            End Get
        End Property

        Friend ReadOnly Property FinaRDCCA2015() As Byte()
            Get
                Return CType(ResourceManager.GetObject("FinaRDCCA2015"), Byte())
            End Get
        End Property

        Friend ReadOnly Property FinaDemoRootCA() As Byte()
            Get
                Return CType(ResourceManager.GetObject("FinaDemoRootCA"), Byte())
            End Get
        End Property

        Friend ReadOnly Property FinaDemoCA2014() As Byte()
            Get
                Return CType(ResourceManager.GetObject("FinaDemoCA2014"), Byte())
            End Get
        End Property
    End Module
End Namespace
