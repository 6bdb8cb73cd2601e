Namespace My.Resources

    ''' <summary>
    ''' The images of Icons.resx: menu and button images of the viewer and its dialogs.
    ''' </summary>
    Friend Module Icons

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("Fentafen.Mivolor.Controls.Ext.Icons", GetType(Icons).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property About() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("About"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property arrow_down_50() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("arrow_down_50"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property arrow_up_50() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("arrow_up_50"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property GoToWebPage() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("GoToWebPage"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PageSetup() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("PageSetup"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Print() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Print"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PrintPreview() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("PrintPreview"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Save() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Save"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Update() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Update"), System.Drawing.Bitmap)
            End Get
        End Property

    End Module

End Namespace
