' Attaches an armor part's object to a ped at a chosen bone with position and rotation offsets,
' lists the gun modes, and provides one shared settings instance. The attach routine records the
' wearer first, then uses it as the attach target and for the bone lookup. In Windows Forms
' builds, the first read of Default also registers a single shutdown handler that saves the
' settings.
Imports GTA
Imports GTA.Native
Imports GTA.Math
Imports System.Media
Imports System.Drawing
Imports System.Windows.Forms

Partial Public Class IronmanV
    Inherits GTA.Script

    Partial Public Class TArmor
        Partial Public Class TArmorPart

            Public Sub attach(pUser As Ped)
                ' Stored on the part, then used both as the attach target and to resolve
                ' destBoneId into a bone index on this same ped.
                user = pUser
                ' The offsets are copied into new Vector3 values component by component, and the
                ' five trailing flags are passed as given.
                THelper.attachEntToEnt(
                    objPart,
                    user,
                    0,
                    THelper.getPedBoneIndex(user, destBoneId),
                    New Vector3(posOffset.X, posOffset.Y, posOffset.Z),
                    New Vector3(rotOffset.X, rotOffset.Y, rotOffset.Z),
                    False,
                    False,
                    False,
                    False,
                    True
                )

                ' After attaching, passes the part object and False to a native function
                ' identified by this hash.
                Native.Function.Call(CType(&H295D82A8559F9150L, Hash), objPart, False)
            End Sub
        End Class
    End Class

    Enum TGunMode
        machineGun
        darts
        missiles
        handRep
        handRep2x
        chestRep
    End Enum
End Class

Namespace My
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "12.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        ''' <summary>
        ''' Synchronized wraps the single instance for use across threads, and Default returns this
        ''' same object to every caller.
        ''' </summary>
        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

#Region "My.Settings auto-save functionality"
#If _MyType = "WindowsForms" Then
        Private Shared addedHandler As Boolean

        Private Shared addedHandlerLockObject As New Object

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Private Shared Sub AutoSaveSettings(ByVal sender As Global.System.Object, ByVal e As Global.System.EventArgs)
            ' Saves only when the application's save-on-exit option is on.
            If My.Application.SaveMySettingsOnExit Then
                My.Settings.Save()
            End If
        End Sub
#End If
#End Region

        Public Shared ReadOnly Property [Default]() As MySettings
            Get

#If _MyType = "WindowsForms" Then
                   ' The unlocked test skips the lock once the handler exists. The test inside the
                   ' lock keeps two first callers from both adding the Shutdown handler, which
                   ' would save twice.
                   If Not addedHandler Then
                        SyncLock addedHandlerLockObject
                            If Not addedHandler Then
                                AddHandler My.Application.Shutdown, AddressOf AutoSaveSettings
                                addedHandler = True
                            End If
                        End SyncLock
                    End If
#End If
                Return defaultInstance
            End Get
        End Property
    End Class
End Namespace
