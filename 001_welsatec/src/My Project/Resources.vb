' The add-in's resources: the names the code reads. The images and icons are blank placeholders;
' prefix is the default prefix.txt that ships in Data.
Namespace My.Resources
    Friend Module Resources
        ''' <summary>
        ''' Returns a new square Bitmap of the given size; its pixels start at zero, which in the
        ''' default 32-bit ARGB format is fully transparent.
        ''' </summary>
        Private Function Blank(size As Integer) As Bitmap
            Return New Bitmap(size, size)
        End Function

        ''' <summary>
        ''' Icon.FromHandle does not take ownership of the handle that GetHicon creates, so
        ''' disposing the Icon leaves that handle open.
        ''' </summary>
        Private Function BlankIcon() As Icon
            Return Icon.FromHandle(Blank(16).GetHicon())
        End Function

        ''' <summary>
        ''' Each read opens the embedded stream named "prefix.txt" again and returns its whole text;
        ''' if no resource has that exact name, the stream is Nothing and StreamReader throws.
        ''' </summary>
        Friend ReadOnly Property prefix As String
            Get
                Using reader As New IO.StreamReader(GetType(Resources).Assembly.GetManifestResourceStream("prefix.txt"))
                    Return reader.ReadToEnd()
                End Using
            End Get
        End Property

        ''' <summary>
        ''' These initializers run once, when the module is first used, so every caller shares the
        ''' same Icon and Bitmap instances.
        ''' </summary>
        Friend ReadOnly Property ClassIcon As Icon = BlankIcon()
        Friend ReadOnly Property TypeIcon As Icon = BlankIcon()
        Friend ReadOnly Property Property2 As Icon = BlankIcon()
        Friend ReadOnly Property DeleteNormal As Bitmap = Blank(16)
        Friend ReadOnly Property DeleteDisabled As Bitmap = Blank(16)
        Friend ReadOnly Property DeletePressed As Bitmap = Blank(16)
        ''' <summary>
        ''' The 32-pixel images are the message-box icons and the statement pictures; the Delete
        ''' images above are 16 pixels.
        ''' </summary>
        Friend ReadOnly Property None32 As Bitmap = Blank(32)
        Friend ReadOnly Property Information32 As Bitmap = Blank(32)
        Friend ReadOnly Property Exclamation32 As Bitmap = Blank(32)
        Friend ReadOnly Property Critical32 As Bitmap = Blank(32)
        Friend ReadOnly Property Question32 As Bitmap = Blank(32)
        Friend ReadOnly Property foreach As Bitmap = Blank(32)
        Friend ReadOnly Property fori As Bitmap = Blank(32)
        Friend ReadOnly Property ifthenelse As Bitmap = Blank(32)
        Friend ReadOnly Property ifthenelseif As Bitmap = Blank(32)
        Friend ReadOnly Property selectcase As Bitmap = Blank(32)
        Friend ReadOnly Property selectcaseelse As Bitmap = Blank(32)
        Friend ReadOnly Property whileloop As Bitmap = Blank(32)
        Friend ReadOnly Property loopwhile As Bitmap = Blank(32)
        Friend ReadOnly Property untilloop As Bitmap = Blank(32)
        Friend ReadOnly Property loopuntil As Bitmap = Blank(32)
    End Module
End Namespace
