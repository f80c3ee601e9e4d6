Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' The images of the tool strip, kept in Resources.resx (blank placeholders).
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("wa_bo_sender.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Private Function Imagen(ByVal name As String) As System.Drawing.Bitmap
            Return CType(ResourceManager.GetObject(name), System.Drawing.Bitmap)
        End Function

        Friend ReadOnly Property Add() As System.Drawing.Bitmap
            Get
                Return Imagen("Add")
            End Get
        End Property

        Friend ReadOnly Property Backup_Green_Button() As System.Drawing.Bitmap
            Get
                Return Imagen("Backup_Green_Button")
            End Get
        End Property

        Friend ReadOnly Property Play() As System.Drawing.Bitmap
            Get
                Return Imagen("Play")
            End Get
        End Property

        Friend ReadOnly Property _Stop() As System.Drawing.Bitmap
            Get
                Return Imagen("_Stop")
            End Get
        End Property

    End Module

End Namespace
