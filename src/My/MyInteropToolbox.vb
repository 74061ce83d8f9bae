Namespace My
    ''' <summary>
    ''' Module used to define the properties that are available in the My Namespace for InteropToolbox.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Module MyInteropToolbox

        ''' <summary>
        ''' One shared toolbox is created on first use of the module and returned by every access.
        ''' </summary>
        Private _toolbox As Microsoft.InteropFormTools.InteropToolbox = New Microsoft.InteropFormTools.InteropToolbox()

        Public ReadOnly Property InteropToolbox() As Microsoft.InteropFormTools.InteropToolbox
            Get
                Return _toolbox
            End Get
        End Property
    End Module
End Namespace
