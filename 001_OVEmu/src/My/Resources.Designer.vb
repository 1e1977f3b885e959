Namespace My.Resources

    '''<summary>
    '''  The program's resources, embedded in its assembly.
    '''</summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        '''<summary>
        '''  The window icon: a blank placeholder, since the art is not in the project.
        '''</summary>
        Friend ReadOnly Property _1433290669_omega_64() As Global.System.Drawing.Icon
            Get
                Return New Global.System.Drawing.Icon(GetType(Resources).Assembly.GetManifestResourceStream("OVEmu._1433290669_omega_64.ico"))
            End Get
        End Property
    End Module
End Namespace
