' Holds a ped frozen in the electrocute ragdoll pose and, once the freeze has lasted long enough,
' shatters it. tick is called repeatedly; it starts the animation, then slows it and pins its time
' at 0.1 so the pose stops moving. When more than 3000 ms have passed since triggerTime,
' destroyPed runs. It spawns ice and glass bursts around ptfxAnchorEnt, stops every handle in
' lPtfx, plays a break sound and then deletes or kills the ped.
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports GTA.Native.PInvoke
Imports SHVDN
Imports Superman_Dot_Net.IniFile
Imports Superman_Dot_Net.THelper

Partial Public Class Superman
    Inherits Script

    Partial Private Class TFrozenPed
        ''' <summary>
        ''' Entity the shatter bursts are attached to; offsets are measured from it, so bursts
        ''' follow it rather than the ped.
        ''' </summary>
        Private ptfxAnchorEnt As Entity
        ''' <summary>
        ''' Start of the freeze window that tick compares with Now.
        ''' </summary>
        Private triggerTime As Date
        Public thePed As Ped

        Public Sub tick()
            If Not THelper.anim_isPlayingPedAnim(thePed, "ragdoll@human", "electrocute", 1) Then
                ' If the ped cannot take the task yet, nothing starts and the check repeats on the
                ' next tick.
                If THelper.canTaskPlayAnim(thePed) Then THelper.anim_playPedAnim(thePed, "ragdoll@human", "electrocute", 8, THelper.animFlags.normal, False)
            Else
                ' Read the time before changing the speed, so the clamp below uses the position
                ' reached so far.
                Dim animTime As Double = THelper.anim_getAnimTime(thePed, "ragdoll@human", "electrocute")
                THelper.anim_setAnimSpeed(thePed, "ragdoll@human", "electrocute", 0.1)
                ' The animation creeps forward at speed 0.1; once its time reaches 0.1 (say 0.13),
                ' it is pulled back to 0.1 and stopped, so the pose is held there.
                If animTime >= 0.1 Then
                    THelper.anim_setAnimTime(thePed, "ragdoll@human", "electrocute", 0.1)
                    THelper.anim_setAnimSpeed(thePed, "ragdoll@human", "electrocute", 0)
                End If
            End If
            ' Fires once the freeze has lasted over 3000 ms since triggerTime. Resetting triggerTime restarts the
            ' window so the shatter does not repeat on the next tick.
            If Now.Subtract(triggerTime).TotalMilliseconds > 3000 Then
                triggerTime = Now
                destroyPed()
            End If
        End Sub

        Private Sub shatterIce()
            ' All bursts are placed at offsets relative to ptfxAnchorEnt, worked out from the ped's bones.
            ' Nothing is spawned when ptfxAnchorEnt is gone.
            If THelper.Exists(ptfxAnchorEnt) Then
                ' Snow bursts at head, both upper arms, spine, thighs and calves (scale 0.2, 0.35
                ' for the spine), plus larger 0.5 snow bursts at head and spine.
                THelper.ptfx_triggerOnEntity(ptfxAnchorEnt, "ent_ray_pro_tree_crash_snow", "des_pro_tree_crash", ptfxAnchorEnt.GetOffsetFromWorldCoords(thePed.GetBoneCoord(Bone.SKEL_Head)), Vector3.Zero, 0.2)
                THelper.ptfx_triggerOnEntity(ptfxAnchorEnt, "ent_dst_snow_tombs", "core", ptfxAnchorEnt.GetOffsetFromWorldCoords(thePed.GetBoneCoord(Bone.SKEL_Head)), Vector3.Zero, 0.5)
                THelper.ptfx_triggerOnEntity(ptfxAnchorEnt, "ent_ray_pro_tree_crash_snow", "des_pro_tree_crash", ptfxAnchorEnt.GetOffsetFromWorldCoords(thePed.GetBoneCoord(Bone.SKEL_L_UpperArm)), Vector3.Zero, 0.2)
                THelper.ptfx_triggerOnEntity(ptfxAnchorEnt, "ent_ray_pro_tree_crash_snow", "des_pro_tree_crash", ptfxAnchorEnt.GetOffsetFromWorldCoords(thePed.GetBoneCoord(Bone.SKEL_R_UpperArm)), Vector3.Zero, 0.2)
                THelper.ptfx_triggerOnEntity(ptfxAnchorEnt, "ent_ray_pro_tree_crash_snow", "des_pro_tree_crash", ptfxAnchorEnt.GetOffsetFromWorldCoords(thePed.GetBoneCoord(Bone.SKEL_Spine0)), Vector3.Zero, 0.35)
                THelper.ptfx_triggerOnEntity(ptfxAnchorEnt, "ent_dst_snow_tombs", "core", ptfxAnchorEnt.GetOffsetFromWorldCoords(thePed.GetBoneCoord(Bone.SKEL_Spine0)), Vector3.Zero, 0.5)
                THelper.ptfx_triggerOnEntity(ptfxAnchorEnt, "ent_ray_pro_tree_crash_snow", "des_pro_tree_crash", ptfxAnchorEnt.GetOffsetFromWorldCoords(thePed.GetBoneCoord(Bone.SKEL_L_Thigh)), Vector3.Zero, 0.2)
                THelper.ptfx_triggerOnEntity(ptfxAnchorEnt, "ent_ray_pro_tree_crash_snow", "des_pro_tree_crash", ptfxAnchorEnt.GetOffsetFromWorldCoords(thePed.GetBoneCoord(Bone.SKEL_R_Thigh)), Vector3.Zero, 0.2)
                THelper.ptfx_triggerOnEntity(ptfxAnchorEnt, "ent_ray_pro_tree_crash_snow", "des_pro_tree_crash", ptfxAnchorEnt.GetOffsetFromWorldCoords(thePed.GetBoneCoord(Bone.SKEL_L_Calf)), Vector3.Zero, 0.2)
                THelper.ptfx_triggerOnEntity(ptfxAnchorEnt, "ent_ray_pro_tree_crash_snow", "des_pro_tree_crash", ptfxAnchorEnt.GetOffsetFromWorldCoords(thePed.GetBoneCoord(Bone.SKEL_R_Calf)), Vector3.Zero, 0.2)
                ' Glass bursts half a unit below and 0.85 above the ped, turned -90 and 90 degrees
                ' on X so the two face opposite ways.
                THelper.ptfx_triggerOnEntity(ptfxAnchorEnt, "ent_ray_train_glass", "des_train_crash", ptfxAnchorEnt.GetOffsetFromWorldCoords(thePed.GetOffsetInWorldCoords(Vector3.RelativeBottom * 0.5F)), New Vector3(-90.0F, 0.0F, 0.0F), 0.8)
                THelper.ptfx_setAlpha(-1, 10)
                THelper.ptfx_triggerOnEntity(ptfxAnchorEnt, "ent_ray_train_glass", "des_train_crash", ptfxAnchorEnt.GetOffsetFromWorldCoords(thePed.GetOffsetInWorldCoords(Vector3.RelativeTop * 0.85F)), New Vector3(90.0F, 0.0F, 0.0F), 0.8)
                THelper.ptfx_setAlpha(-1, 10)
                ' A very small smash effect, scale 0.005, at the ped's centre.
                THelper.ptfx_triggerOnEntity(ptfxAnchorEnt, "glass_smash", "core", ptfxAnchorEnt.GetOffsetFromWorldCoords(thePed.Position), Vector3.Zero, 0.005)
            End If
        End Sub

        ''' <summary>
        ''' The shatter runs first, while thePed is still set and its bones can be read.
        ''' </summary>
        Public Sub destroyPed()
            thePed.BlockPermanentEvents = False
            shatterIce()
            ' Entries of -1 are skipped. Clearing the list afterwards keeps the handles from being
            ' stopped twice.
            For Each fxHandle As Integer In lPtfx
                If fxHandle <> -1 Then THelper.ptfx_stop(fxHandle)
            Next
            lPtfx.Clear()
            ' rndGen.Next(1, 4) gives 1, 2 or 3, picking one of three freeze_break sounds.
            THelper.play3DSound(Superman.soundsPath & "freeze_break_" & CStr(Superman.rndGen.Next(1, 4)) & ".mp3", thePed.Position, False, 0.5, 150)
            THelper.anim_stopPedAnim(thePed, "ragdoll@human", "electrocute", 2)
            ' Any other ped is removed from the world; the player's own character is killed
            ' instead.
            If thePed.Handle <> Game.Player.Character.Handle Then
                thePed.Delete()
            Else
                thePed.Kill()
            End If
            ' After this, thePed is Nothing, so neither tick nor destroyPed may be called again on
            ' this instance.
            thePed = Nothing
        End Sub

    End Class


End Class
