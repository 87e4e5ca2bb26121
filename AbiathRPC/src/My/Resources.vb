Namespace My.Resources
    ''' <summary>
    ''' The plug-in's menu and logo images. The art isn't here: each is a blank 16x16 placeholder.
    ''' </summary>
    Friend Module Resources
        Friend ReadOnly Property group_link As Bitmap = New Bitmap(16, 16)
        Friend ReadOnly Property connect As Bitmap = New Bitmap(16, 16)
        Friend ReadOnly Property key_add As Bitmap = New Bitmap(16, 16)
        Friend ReadOnly Property package_green As Bitmap = New Bitmap(16, 16)
        Friend ReadOnly Property lock_edit As Bitmap = New Bitmap(16, 16)
    End Module
End Namespace
