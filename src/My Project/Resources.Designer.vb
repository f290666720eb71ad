Namespace My.Resources

    ''' <summary>
    ''' The strongly typed resources of My Project\Resources.resx.
    ''' </summary>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("LorleTro.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property FW_V1_2() As Byte()
            Get
                Return CType(ResourceManager.GetObject("FW_V1_2"), Byte())
            End Get
        End Property

        Friend ReadOnly Property Picture_V1_1() As Byte()
            Get
                Return CType(ResourceManager.GetObject("Picture_V1_1"), Byte())
            End Get
        End Property
    End Module
End Namespace
