' Runs a ped-worn jetpack that flies by physics forces. Equipping creates two hidden props and a
' set of decorative props on the ped's back. One hidden prop, objAux, carries the ped while the
' engine is on and receives the thrust forces. The other, objSoundAux, carries the engine sounds.
' The caller sets the tmp* input flags and calls tick once per frame; tick moves objAux, or the
' vehicle when inBike is true, and also handles crashes, stun, explosions, effects and the HUD.
' turnOnJetpack does nothing until toggleJetpack has set jetpackEquipped. For non-player users,
' AITick steers objAux toward target or targetPos.
Imports System.Drawing
Imports GTA
Imports GTA.Math
Imports GTA.Native

Public Class TJetpack
    ''' <summary>
    ''' Animation set and clip that stealVeh plays for ordinary vehicles; the two fields below are
    ''' the set and clip it uses for bikes and seasharks instead.
    ''' </summary>
    Dim sDictStealVeh2 As THelper.TAnimDict
    Dim sAnimStealVeh2 As String
    Dim sDictStealVehBike As THelper.TAnimDict
    Dim sAnimStealVehBike As String

    Public user As Ped
    Public jetpack As Prop
    Public fakeProps As List(Of Prop)
    ''' <summary>
    ''' When set, water contact neither blocks equipping or ignition nor counts as a crash in
    ''' collisionCheck.
    ''' </summary>
    Public bIgnoreWater As Boolean
    ''' <summary>
    ''' When set, collisionCheck skips wall-impact stun; water hits still stun unless bIgnoreWater
    ''' is also set.
    ''' </summary>
    Public bIgnoreCrash As Boolean
    Public bIgnoreExplosions As Boolean
    ''' <summary>
    ''' Set when the user fires an explosive weapon; tick ignores nearby explosions for 1000 ms
    ''' after it.
    ''' </summary>
    Private timerIgnoreExplosions As DateTime

    Private animChute As THelper.TAnimDict
    Private animIdleUBd As THelper.TAnimDict
    Private animPutChute As THelper.TAnimDict

    ''' <summary>
    ''' Model used for both hidden helper props, objAux and objSoundAux.
    ''' </summary>
    Dim objAuxModelStr As String
    Dim objAuxModel As Model
    ''' <summary>
    ''' Invisible physics prop the ped is attached to while flying; all on-foot thrust, hover and
    ''' steering forces go to it.
    ''' </summary>
    Public objAux As Prop
    ''' <summary>
    ''' Invisible prop attached to the ped at a vertical offset of soundObjectDist; both engine
    ''' sounds play from it, so moving it shifts where the sound comes from.
    ''' </summary>
    Dim objSoundAux As Prop
    ''' <summary>
    ''' Resting vertical offset of objSoundAux; tick eases soundObjectDist back to this value by 0.5
    ''' per tick.
    ''' </summary>
    Dim soundObjectMinValue As Double
    Dim soundObjectDist As Double

    ''' <summary>
    ''' Decorative props that make up the visible jetpack; createProps fills the list and
    ''' removeProps empties it.
    ''' </summary>
    Public fakeJetpackProps As List(Of TFakeJetpack)

    ''' <summary>
    ''' One decorative prop with two attachment poses: the idle pose on a ped bone, and the flying
    ''' pose relative to jpbase, which is used when the pack is dropped.
    ''' </summary>
    Class TFakeJetpack
        Public obj As Prop = Nothing
        Public offsetFlying As Vector3
        Public offsetIdle As Vector3
        Public rotFlying As Vector3
        Public rotIdle As Vector3
        Public Sub New(ByVal o As Prop, ByVal pOffsetFlying As Vector3, ByVal pOffsetIdle As Vector3, ByVal pRotFlying As Vector3, ByVal pRotIdle As Vector3)
            Me.obj = o
            Me.offsetFlying = pOffsetFlying
            Me.offsetIdle = pOffsetIdle
            Me.rotFlying = pRotFlying
            Me.rotIdle = pRotIdle
            ' The prop is released to the game right away, so it may vanish; tick therefore
            ' reattaches these props periodically and drops entries whose calls throw.
            Me.obj.MarkAsNoLongerNeeded()
        End Sub
        Public Sub attachFlying(ByVal where As Entity, ByVal bone As Integer)
            ' Detaching first lets the same prop move between the ped and jpbase without stacking
            ' attachments.
            Me.obj.Detach()
            Me.obj.AttachTo(where, bone, offsetFlying, rotFlying)
        End Sub
        Public Sub attachIdle(ByVal where As Entity, ByVal bone As Integer)
            Me.obj.Detach()
            THelper.attachEntToEnt(Me.obj, where, 0, bone, offsetIdle, rotIdle, False, False, False, False, True)
        End Sub
    End Class


    Private bIgnoreHealthCheck As Boolean

    ''' <summary>
    ''' Tick counter that grows by 10 each tick and wraps to 0, used to spread periodic work over
    ''' frames.
    ''' </summary>
    Private timeCounter As Short
    ''' <summary>
    ''' Thrust vector for on-foot flight. objAux.ApplyForce uses it scaled by forceCoef and
    ''' moveEase; movement input pulls it toward the camera direction, and it decays every tick.
    ''' </summary>
    Private velChange As Vector3

    Private forceCoef As Double
    ''' <summary>
    ''' Engine state. jetpackEquipped only means the pack is worn; the ped can wear the pack with
    ''' the engine off.
    ''' </summary>
    Public bJetPackOn As Boolean
    ''' <summary>
    ''' Visual tilt added to the flight rotation: X is pitch from forward and backward input, Y is
    ''' roll from strafing and mouse motion. Both are clamped and decay 3% per tick.
    ''' </summary>
    Public rotOffset As Vector3
    ''' <summary>
    ''' Thrust multiplier. speedInc raises it up to maxSpeed, tick lets it decay toward 0.3 when
    ''' forward is not held, and resetVar sets it to 0.5.
    ''' </summary>
    Public forwardCoef As Double
    Private timerSinceLastFwdDown As DateTime

    ''' <summary>
    ''' Ramp from 0 to 1 that scales thrust, so movement input builds up over about 100 ticks
    ''' instead of starting at full force.
    ''' </summary>
    Private moveEase As Double

    ''' <summary>
    ''' 0 means each speedInc call adds a large step (press mode); 1 means small steps meant for
    ''' repeated calls while a key is held.
    ''' </summary>
    Public speedIncMode As Short

    ''' <summary>
    ''' Particle and sound handles; -1 means none is active, and handlePTFX and stopPTFX rely on
    ''' that value.
    ''' </summary>
    Private ptfxID_exh1 As Integer
    Private ptfxID_exh2 As Integer
    Private ptfxSmoke1 As Integer
    Private ptfxSmoke2 As Integer
    Private soundID As Integer
    Private soundID2 As Integer
    ''' <summary>
    ''' Set by stopPTFX so that the next handlePTFX call starts both engine sounds again.
    ''' </summary>
    Private bStartSound As Boolean
    ''' <summary>
    ''' Current speed vector of whatever is moving: the ped, objAux or the vehicle. tick refreshes
    ''' it every frame.
    ''' </summary>
    Private jetpackSpeed As Vector3
    Private TRandom As Random

    Public bPlayer As Boolean
    ''' <summary>
    ''' Time of the last engine toggle. turnOnJetpack refuses to ignite within 2000 ms of it, and
    ''' collisionCheck ignores crashes within 3000 ms of it.
    ''' </summary>
    Public timerWaitTurnOnAgain As DateTime
    ''' <summary>
    ''' Speed from the previous collisionCheck call; the difference from the current speed detects
    ''' sudden stops.
    ''' </summary>
    Private speedChange As Double
    Private timerStunned As DateTime
    Private bStunned As Boolean
    ''' <summary>
    ''' Stun length in ms, set from impact severity and clamped to 2000 through 5000.
    ''' </summary>
    Private timeStunned As Short
    Public jetpackEquipped As Boolean
    ''' <summary>
    ''' Set when tick takes the parachute away during flight, so that it is given back once the
    ''' jetpack is unequipped.
    ''' </summary>
    Private reEquipParachute As Boolean
    ''' <summary>
    ''' Alive state from the previous tick, used to detect death and respawn.
    ''' </summary>
    Public playerWasAlive As Boolean
    Private timerNotAiming As DateTime
    ''' <summary>
    ''' Input flags written by the caller each frame before tick runs; AITick also writes
    ''' tmpShooting for non-player users.
    ''' </summary>
    Public tmpAiming As Boolean
    Public tmpShooting As Boolean
    Public tmpMoveFwd As Boolean
    Public tmpMoveBwd As Boolean
    Public tmpMoveLeft As Boolean
    Public tmpMoveRight As Boolean
    Public tmpSprint As Boolean
    Public tmpCrouch As Boolean
    ''' <summary>
    ''' Snapshots from the previous tick. tick pushes objAux back toward them to hold altitude and
    ''' horizontal position when there is no input.
    ''' </summary>
    Private prevZPos As Double
    Private prevXYPos As Vector3
    Private timerToggleEngineDown As DateTime
    ''' <summary>
    ''' The caller sets this while the look-behind control is used; tick treats the user as looking
    ''' behind for 500 ms after it.
    ''' </summary>
    Public timerLookBehind As DateTime
    Private lookingBehind As Boolean
    ''' <summary>
    ''' Last mouse X position; its change each tick becomes roll.
    ''' </summary>
    Private lastMousePos As Vector2

    ''' <summary>
    ''' Set while the flight animations have been cleared for a reload, so that they are played
    ''' again once the reload ends.
    ''' </summary>
    Public bRestoreAnims As Boolean
    Private previousWeapon As WeaponHash
    Private timerSinceWeaponChange As DateTime
    ''' <summary>
    ''' Cached current vehicle of the user; inBike reads it and tick refreshes it every frame.
    ''' </summary>
    Private playerVeh As Vehicle
    Private wasInBike As Boolean

    ''' <summary>
    ''' AI destination; AITick overwrites it with target's position whenever target exists, and
    ''' clears it once within 10 units.
    ''' </summary>
    Public targetPos As Vector3
    Public target As Entity
    Private timerWaitAttackAgain As DateTime
    ''' <summary>
    ''' Thrust stops being applied at this speed; the engine speed cap is set 20 above it, and
    ''' forwardCoef is clamped to it.
    ''' </summary>
    Public maxSpeed As Double

    Public disableDamageOnCrash As Boolean

    ''' <summary>
    ''' Set by stealVehTick when the user stands close to a vehicle's driver; stealVeh consumes it.
    ''' </summary>
    Private canStealVeh As Boolean
    Private closerVeh As Vehicle

    ''' <summary>
    ''' The decorative prop that detachJetpack releases as a free physics object; the other props
    ''' attach to it.
    ''' </summary>
    Public jpbase As Prop
    Dim animsetPutOff As THelper.TAnimDict
    ''' <summary>
    ''' Height above which the engine fails for 5 seconds.
    ''' </summary>
    Public maxHeight As Double

    Private timerEngineFail As DateTime
    Private bEngineFail As Boolean
    Private groundPos As Vector3
    Private timerReloading As DateTime

    ''' <summary>
    ''' HUD position offsets added to the speed and height box drawn in tick.
    ''' </summary>
    Public hudOffset_x As Double
    Public hudOffset_y As Double

    ''' <summary>
    ''' Full teardown: deletes every decorative prop and objAux, detaches the user, and deletes the
    ''' user unless bKeepUser is set. Each step has its own empty Catch, so an entity that is
    ''' already gone does not stop the rest of the cleanup.
    ''' </summary>
    Public Sub remove(ByVal bKeepUser As Boolean)
        For Each obj In fakeJetpackProps
            Try
                obj.obj.Detach()
                obj.obj.Delete()
            Catch
            End Try
        Next
        fakeJetpackProps.Clear()
        Try
            If user.IsAttached Then
                user.Detach()
            End If
            If Not bKeepUser Then
                user.Delete()
                user = Nothing
            End If
        Catch
        End Try

        Try
            objAux.Detach()
            objAux.Delete()
            objAux = Nothing
        Catch
        End Try
    End Sub

    Public Function userAlive() As Boolean
        Return Not user.IsDead
    End Function

    ''' <summary>
    ''' Equips or unequips the pack. When it is already equipped, it turns the engine off and
    ''' deletes the props. Otherwise it checks that the user can wear it, plays the put-on animation
    ''' unless bFast is set, creates the hidden and decorative props, and starts the engine when
    ''' bEquip is true. bFast skips the animation, the waits and the screen fade, which tick uses to
    ''' rebuild the pack in one step.
    ''' </summary>
    Public Sub toggleJetpack(Optional ByVal bFast As Boolean = False, Optional ByVal bEquip As Boolean = True)
        If jetpackEquipped Then
            turnOffJetpack()
            removeProps()
            Exit Sub
        End If
        ' Equipping is refused while dead, just respawned, in a non-bike vehicle, entering a
        ' vehicle, getting up, ragdolling, or in water (unless bIgnoreWater is set).
        If Not Exists(user) OrElse Not userAlive() OrElse (Exists(user.CurrentVehicle) AndAlso Not inBike) OrElse user.IsGettingIntoAVehicle OrElse user.IsGettingUp OrElse (user.IsInWater AndAlso Not bIgnoreWater) OrElse user.IsRagdoll OrElse Not playerWasAlive Then Exit Sub

        If bPlayer AndAlso Not bFast Then
            Native.Function.Call(CType(12275263158295789168UL, Hash), user, GameplayCamera.RelativeHeading)

            ' The screen fades out before props are created, so the player does not see them
            ' spawn; the Catch block fades it back in if anything fails.
            Game.FadeScreenOut(500)
            Script.Wait(200)
        End If
        ' Clears any props left from a previous equip, including a pack dropped by detachJetpack.
        removeProps()
        Try

            If Not inBike() Then
                user.Detach()
                If Not bFast Then Script.Wait(200)
            End If

            If Not bFast AndAlso Not inBike(True) Then
                anim_playPedAnim(user, animPutChute.dict, "puton_parachute", 8, 48, False)
                Script.Wait(100)
                ' Waits until the put-on animation reaches 60%, so the props appear partway
                ' through it.
                Do While anim_isPlayingPedAnim(user, animPutChute.dict, "puton_parachute", 0.6)
                    Script.Wait(10)
                Loop
            End If

            ' Removes stray objects of the helper model within 3 units, so old hidden props do not
            ' pile up.
            clearObjects(objAuxModel.Hash, user.Position, 3)
            objAux = World.CreateProp(objAuxModel, user.Position, False, False)
            objSoundAux = World.CreateProp(objAuxModel, user.Position, False, False)
            objAux.IsVisible = False
            objSoundAux.IsVisible = False

            Dim boneID As Integer = Native.Function.Call(Of Integer)(CType(5170871713518273099UL, Hash), user)
            Native.Function.Call(CType(5949884333633149191UL, Hash), objAux, boneID)
            Native.Function.Call(CType(5949884333633149191UL, Hash), objSoundAux, boneID)

            Script.Wait(10)

            createProps()


            For Each obj In fakeJetpackProps
                obj.attachIdle(user, THelper.GetPedBoneIndex(user, 24818))
            Next

            ' Starts the sound prop at its resting offset with no collision, so it cannot push the
            ' ped.
            soundObjectDist = soundObjectMinValue
            setCollision(objSoundAux, False, False)
            objSoundAux.IsVisible = False
            objSoundAux.AttachTo(user, 0, New Vector3(0.0, 0.0, soundObjectDist), Vector3.Zero)

            If bPlayer Then
                Game.FadeScreenIn(500)
            End If

            If Not bFast Then
                Do While anim_isPlayingPedAnim(user, animPutChute.dict, "puton_parachute", 0.9)
                    Script.Wait(10)
                Loop
            End If
            ' jetpackEquipped must be set before turnOnJetpack, because turnOnJetpack exits when
            ' it is false.
            Me.jetpackEquipped = True
            If bEquip Then
                turnOnJetpack()
            Else
                ' When the engine is not started, objAux is frozen with collision off, so it stays
                ' put until turnOnJetpack enables it.
                setCollision(objAux, False, True)
                objAux.FreezePosition = True
            End If
            If bPlayer Then
                playerVeh = Game.Player.Character.CurrentVehicle
                If inBike() Then
                    UI.ShowSubtitle("Hold " & getControlName(86) & " to toggle Jetpack engine on/off.")
                Else
                    UI.ShowSubtitle("Hold " & getControlName(22) & " to toggle Jetpack engine on/off.")
                End If
            End If
        Catch ex As Exception
            ' On any failure the pack is marked unequipped, and the screen is faded back in so a
            ' player is not left on a dark screen.
            Me.jetpackEquipped = False
            If bPlayer Then
                Game.FadeScreenIn(500)
                Script.Wait(350)
                UI.ShowSubtitle("Error creating jetpack")
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Switches the engine; turning it off records the time, so turnOnJetpack ignores requests for
    ''' the next 2000 ms.
    ''' </summary>
    Public Sub toggleEngine()
        If bJetPackOn Then
            turnOffJetpack()
            timerWaitTurnOnAgain = Now()
        Else
            turnOnJetpack()
        End If
    End Sub


    ''' <summary>
    ''' Builds the seven decorative props only when the list is empty, so repeated calls never
    ''' duplicate them. Each prop is created at getCreationPos, passed to the same bone native as
    ''' the hidden props, and stored with its flying and idle offsets and rotations. The third prop
    ''' becomes jpbase.
    ''' </summary>
    Public Sub createProps()

        If fakeJetpackProps.Count = 0 Then

            Dim boneID As Integer = Native.Function.Call(Of Integer)(CType(5170871713518273099UL, Hash), user)
            Dim packModel As Model = New Model("p_parachute_s")
            packModel.Request()
            clearObjects(packModel.Hash, user.Position, 1)
            Dim obj0 As Prop = World.CreateProp(packModel, getCreationPos(), False, False)

            Native.Function.Call(CType(5949884333633149191UL, Hash), obj0, boneID)

            fakeJetpackProps.Add(New TFakeJetpack(obj0, New Vector3(0.025, -0.12, 0.38), New Vector3(0.05, -0.165, 0.02), New Vector3(0, 0, 0), New Vector3(180, -90, 0)))

            packModel = New Model("p_michael_scuba_tank_s")
            packModel.Request()
            clearObjects(packModel.Hash, user.Position, 1)
            Dim obj1 As Prop = World.CreateProp(packModel, getCreationPos(), False, False)
            Native.Function.Call(CType(5949884333633149191UL, Hash), obj1, boneID)


            fakeJetpackProps.Add(New TFakeJetpack(obj1, New Vector3(0, 0, 0), New Vector3(-0.38, -0.325, 0), New Vector3(0, 0, 0), New Vector3(180, -90, 0)))

            packModel = New Model("p_s_scuba_tank_s")
            packModel.Request()
            clearObjects(packModel.Hash, user.Position, 1)
            Dim obj2 As Prop = World.CreateProp(packModel, getCreationPos(), False, False)
            Native.Function.Call(CType(5949884333633149191UL, Hash), obj2, boneID)


            fakeJetpackProps.Add(New TFakeJetpack(obj2, New Vector3(-0.38, -0.325, 0), New Vector3(-0.38, -0.325, 0), New Vector3(180, 180, 0), New Vector3(180, -90, 0)))

            ' jpbase is the prop that detachJetpack drops; the flying offsets of the other props
            ' are relative to it.
            jpbase = obj2

            Dim nightstickModel As Model = New Model("w_me_nightstick")
            nightstickModel.Request()
            clearObjects(nightstickModel.Hash, user.Position, 1)
            Dim obj3 As Prop = World.CreateProp(nightstickModel, getCreationPos(), False, False)
            Native.Function.Call(CType(5949884333633149191UL, Hash), obj3, boneID)


            fakeJetpackProps.Add(New TFakeJetpack(obj3, New Vector3(-0.28, -0.2, -0.3), New Vector3(-0.3, 0.42, 0.28), New Vector3(-10, 0, -90), New Vector3(98, 0, 20)))

            nightstickModel = New Model("w_me_nightstick")
            nightstickModel.Request()
            clearObjects(nightstickModel.Hash, user.Position, 1)
            Dim obj4 As Prop = World.CreateProp(nightstickModel, getCreationPos(), False, False)
            Native.Function.Call(CType(5949884333633149191UL, Hash), obj4, boneID)


            fakeJetpackProps.Add(New TFakeJetpack(obj4, New Vector3(0.28, -0.2, -0.3), New Vector3(-0.3, 0.42, -0.34), New Vector3(10, 0, -90), New Vector3(75, 0, 20)))

            Dim puckModel As Model = New Model("proair_hoc_puck")
            puckModel.Request()
            clearObjects(puckModel.Hash, user.Position, 1)
            Dim obj5 As Prop = World.CreateProp(puckModel, getCreationPos(), False, False)
            Native.Function.Call(CType(5949884333633149191UL, Hash), obj5, boneID)

            fakeJetpackProps.Add(New TFakeJetpack(obj5, New Vector3(0, 0, 0), New Vector3(-0.125, -0.08, 0.205), New Vector3(0, 0, 0), New Vector3(15, 0, 0)))

            puckModel = New Model("proair_hoc_puck")
            puckModel.Request()
            clearObjects(puckModel.Hash, user.Position, 1)
            Dim obj6 As Prop = World.CreateProp(puckModel, getCreationPos(), False, False)
            Native.Function.Call(CType(5949884333633149191UL, Hash), obj6, boneID)

            fakeJetpackProps.Add(New TFakeJetpack(obj6, New Vector3(0, 0, 0), New Vector3(-0.125, -0.08, -0.205), New Vector3(0, 0, 0), New Vector3(-15, 0, 0)))


        End If

    End Sub
    ''' <summary>
    ''' Deletes the hidden props and every decorative prop, going through the list backwards. Each
    ''' deletion has its own Try, so one missing prop does not stop the others. jetpackEquipped is
    ''' cleared first, so tick stops maintaining the props.
    ''' </summary>
    Public Sub removeProps()
        jetpackEquipped = False


        If Exists(objSoundAux) Then
            objSoundAux.Detach()
            objSoundAux.Delete()
        End If
        If Exists(objAux) Then
            objAux.Detach()
            objAux.Delete()
        End If

        If fakeJetpackProps.Count > 0 Then
            For i As Short = fakeJetpackProps.Count - 1 To 0 Step -1
                Try
                    fakeJetpackProps.Item(i).obj.Detach()
                    fakeJetpackProps.Item(i).obj.Delete()
                Catch
                End Try
            Next
            fakeJetpackProps.Clear()

        End If

    End Sub

    ''' <summary>
    ''' Replays the flight pose whenever the base flight clip is no longer playing, for example
    ''' after another task cleared it.
    ''' </summary>
    Private Sub checkAnim()
        If Not anim_isPlayingPedAnim(user, animChute.dict, "chute_idle_right", 1) Then
            playIdleAnim()
        End If
    End Sub

    ''' <summary>
    ''' Calls the same four natives that playIdleAnim sets at the start of flight, with the opposite
    ''' boolean values.
    ''' </summary>
    Public Sub restorePedBehavior()

        Native.Function.Call(CType(11496187148832857076UL, Hash), user, False)
        Native.Function.Call(CType(7166301455914477326UL, Hash), user, True)
        Native.Function.Call(CType(1058443069242033984UL, Hash), user, True)
        Native.Function.Call(CType(8309579803502395691UL, Hash), user, True)

    End Sub


    ''' <summary>
    ''' Puts the ped in the flight pose on objAux: a looping body clip, then an upper-body clip
    ''' frozen at 5% as a still pose, and finally attaches the ped to objAux. With bAnimOnly set it
    ''' only reapplies the pose. The ped is not detached, objAux is not moved, and its physics are
    ''' left alone, so the ped can be restored mid-flight without losing momentum. In a bike it does
    ''' nothing, because the ped stays seated.
    ''' </summary>
    Private Sub playIdleAnim(Optional ByVal bAnimOnly As Boolean = False)

        If inBike() Then Exit Sub

        If Not bAnimOnly Then user.Detach()
        Native.Function.Call(CType(11496187148832857076UL, Hash), user, True)
        Native.Function.Call(CType(7166301455914477326UL, Hash), user, False)
        Native.Function.Call(CType(1058443069242033984UL, Hash), user, False)
        Native.Function.Call(CType(8309579803502395691UL, Hash), user, False)

        Native.Function.Call(CType(10888921553773003503UL, Hash), user, True)

        user.CanRagdoll = False
        user.Task.ClearAllImmediately()


        anim_playPedAnim(user, Me.animChute.dict, "chute_idle_right", 1, THelper.animFlags.repeat, True)
        resetTimeOut()
        ' Waits for each clip to start, bounded by timedOut(100), so a clip that never loads
        ' cannot hang the script.
        Do While Not anim_isPlayingPedAnim(user, Me.animChute.dict, "chute_idle_right", 1) And Not timedOut(100)
            Script.Wait(10)
        Loop

        anim_playPedAnim(user, Me.animIdleUBd.dict, "horny_biker_loop", 8, 49, True)

        resetTimeOut()
        Do While Not anim_isPlayingPedAnim(user, Me.animIdleUBd.dict, "horny_biker_loop", 1) And Not timedOut(100)
            Script.Wait(10)
        Loop

        anim_setAnimSpeed(user, Me.animIdleUBd.dict, "horny_biker_loop", 0.0)
        anim_setAnimTime(user, Me.animIdleUBd.dict, "horny_biker_loop", 0.05)
        ' objAux is placed 0.1 above the ped before the attach, so the ped does not jump to
        ' wherever objAux was left.
        If Not bAnimOnly Then objAux.Position = user.Position + Vector3.WorldUp * 0.1
        user.AttachTo(objAux, 0, New Vector3(0.0, -0.1, 0.0), Vector3.Zero)

        If Not bAnimOnly Then
            setCollision(objAux, True, True)
            objAux.FreezePosition = False
            ' objAux gets the velocity captured in velChange, so the user keeps their momentum
            ' when the engine ignites.
            objAux.Velocity = velChange
        End If

    End Sub

    ''' <summary>
    ''' Label for the speed mode: 0 gives the press text, any other value gives the hold text,
    ''' matching the two branches in speedInc.
    ''' </summary>
    Private Function getspeedIncMode() As String

        If speedIncMode = 0 Then
            Return "Press to increase"
        Else
            Return "Hold to increase"
        End If

    End Function

    ''' <summary>
    ''' Runs every flight tick. It starts the looping heat haze once, adds a light behind the user,
    ''' fires two exhaust flashes, and starts the two engine sounds after stopPTFX has requested
    ''' them.
    ''' </summary>
    Private Sub handlePTFX()

        If Not bJetPackOn Then Exit Sub

        ' Flash scale is forwardCoef*0.1 clamped to 1 through 1.8; for example, forwardCoef 15
        ' gives 1.5, and anything up to 10 gives 1.
        Dim scaleCoef As Double = (System.Math.Min(1.8, System.Math.Max(1, forwardCoef * 0.1)))

        ' Effects are skipped while the user is off screen; the looping haze starts later, once
        ' the user is visible.
        If Not user.IsOnScreen Then
            Exit Sub
        End If
        If ptfxID_exh1 = -1 Then
            If Not inBike() Then
                ptfxID_exh1 = ptfx_startOnEntity(objAux, "scr_trev4_747_engine_heathaze", "scr_solomon3", New Vector3(0, -0.45, -0.02), New Vector3(-97, 0, 0), 0.35)
            Else
                ptfxID_exh1 = ptfx_startOnPedBone(user, 24818, "scr_trev4_747_engine_heathaze", "scr_solomon3", New Vector3(-0.4, -0.31, 0.1), New Vector3(0, 0, 87), 0.35)
            End If

        End If

        Dim lightPos As Vector3 = Native.Function.Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, user, 0, -0.5, -0.3)


        ' The light's range shrinks as speed grows, as 25 minus speed with a minimum of 0.1; at
        ' speed 10 the range is 15, and from speed 25 upward it is 0.1.
        Native.Function.Call(Hash.DRAW_LIGHT_WITH_RANGE, lightPos.X, lightPos.Y, lightPos.Z, 255, 220, 70, 0.65, System.Math.Max(0.1, 25 - jetpackSpeed.Length))


        ' During engine failure the flashes fire on only about 20% of ticks, so the exhaust
        ' sputters.
        If bEngineFail Then
            If TRandom.NextDouble < 0.2 Then
                ptfx_triggerOnPedBone(user, 24818, "muz_assault_rifle", "scr_fbi5a", New Vector3(-0.33 + scaleCoef * -0.05, -0.31, 0.1), New Vector3(0, 0, 180), scaleCoef)
                ptfx_triggerOnPedBone(user, 24818, "muz_assault_rifle", "scr_fbi5a", New Vector3(-0.33 + scaleCoef * -0.05, -0.31, -0.1), New Vector3(0, 0, 180), scaleCoef)
            End If
        Else

            ptfx_triggerOnPedBone(user, 24818, "muz_assault_rifle", "scr_fbi5a", New Vector3(-0.33 + scaleCoef * -0.05, -0.31, 0.1), New Vector3(0, 0, 180), scaleCoef)
            ptfx_triggerOnPedBone(user, 24818, "muz_assault_rifle", "scr_fbi5a", New Vector3(-0.33 + scaleCoef * -0.05, -0.31, -0.1), New Vector3(0, 0, 180), scaleCoef)
        End If

        ' The first call only allocates the sound handles; playback starts on a later call while
        ' bStartSound is set. The flag is cleared after the second sound starts, so each sound
        ' starts once per ignition.
        If soundID = -1 Then
            soundID = Native.Function.Call(Of Integer)(Hash.GET_SOUND_ID)
        Else
            If bStartSound Then
                playSoundFromEntity(soundID, "Woosh_02", objSoundAux, "FBI_HEIST_ELEVATOR_SHAFT_DEBRIS_SOUNDS")
            End If
        End If

        If soundID2 = -1 Then
            soundID2 = Native.Function.Call(Of Integer)(Hash.GET_SOUND_ID)
        Else
            If bStartSound Then
                bStartSound = False
                playSoundFromEntity(soundID2, "Woosh_01", objSoundAux, "FBI_HEIST_ELEVATOR_SHAFT_DEBRIS_SOUNDS")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Stops the looping effects and resets their handles to -1, so handlePTFX starts them again on
    ''' the next ignition. It also stops both sounds and sets bStartSound so that they replay. The
    ''' sound handles themselves are kept.
    ''' </summary>
    Private Sub stopPTFX()
        If ptfxID_exh1 <> -1 Then ptfx_stop(ptfxID_exh1)
        If ptfxID_exh2 <> -1 Then ptfx_stop(ptfxID_exh2)

        If ptfxSmoke1 <> -1 Then ptfx_stop(ptfxSmoke1)
        If ptfxSmoke2 <> -1 Then ptfx_stop(ptfxSmoke2)

        ptfxID_exh1 = -1
        ptfxID_exh2 = -1

        ptfxSmoke1 = -1
        ptfxSmoke2 = -1

        If soundID > -1 Then
            bStartSound = True
            Native.Function.Call(Hash.STOP_SOUND, soundID)
        End If

        If soundID2 > -1 Then
            bStartSound = True
            Native.Function.Call(Hash.STOP_SOUND, soundID2)
        End If

    End Sub

    ''' <summary>
    ''' Direction source for steering: the gameplay camera for the player, and objAux's own rotation
    ''' for AI users, so AI heading follows what AITick sets.
    ''' </summary>
    Private Function getCamRot() As Vector3

        If bPlayer Then
            Return GameplayCamera.Rotation
        ElseIf Exists(objAux) Then
            Return objAux.Rotation
        End If
        Return Vector3.Zero

    End Function

    ''' <summary>
    ''' Aim point: for the player, 25 units along the camera direction; for AI, a random point
    ''' within 1 unit of the target. Returns zero when there is neither.
    ''' </summary>
    Private Function GetTargetPos() As Vector3

        If bPlayer Then
            Return GameplayCamera.Position + THelper.RotationToDirection(GameplayCamera.Rotation) * 25
        ElseIf Exists(target) AndAlso Exists(objAux) Then
            Dim v As Vector3 = target.Position
            Return v.Around(1.0)
        End If

        Return Vector3.Zero
    End Function

    ''' <summary>
    ''' Stops the engine but keeps the pack on. The ped is released from objAux, which is frozen
    ''' with collision off, and the sound prop is frozen in place. The props return to the idle pose
    ''' and objAux gets gravity back. bJetPackOn is cleared last, so resetVar still reads objAux's
    ''' speed and position.
    ''' </summary>
    Public Sub turnOffJetpack()
        If Not bJetPackOn Then Exit Sub

        resetVar()
        stopPTFX()
        If bPlayer Then GameplayCamera.StopShaking()
        playerVeh = user.CurrentVehicle
        If Not inBike() Then
            user.Detach()
            objAux.FreezePosition = True
            setCollision(objAux, False, True)
        End If

        If Exists(objSoundAux) Then
            objSoundAux.Detach()
            objSoundAux.IsVisible = False
            setCollision(objSoundAux, False, False)
            objSoundAux.FreezePosition = True
        End If

        ' While stunned, ragdoll is left enabled and the flight clips are left alone, so the stun
        ' ragdoll is not interrupted.
        If Not bStunned Then
            If Not user.CanRagdoll Then
                user.CanRagdoll = True
            End If
            user.Task.ClearAnimation(Me.animChute.dict, "chute_idle_right")
            user.Task.ClearAnimation(Me.animIdleUBd.dict, "horny_biker_loop")
        End If

        For Each obj In fakeJetpackProps
            obj.attachIdle(user, THelper.GetPedBoneIndex(user, 24818))
        Next
        Native.Function.Call(Hash.SET_ENTITY_HAS_GRAVITY, objAux, True)

        restorePedBehavior()

        bJetPackOn = False

    End Sub

    ''' <summary>
    ''' Starts the engine on an equipped pack. bForce lets it start while ragdolling or getting up;
    ''' collisionCheck and tick use this to restart in mid-air. The 2000 ms cooldown after the last
    ''' toggle applies even with bForce set.
    ''' </summary>
    Public Sub turnOnJetpack(Optional ByVal bForce As Boolean = False)
        playerVeh = user.CurrentVehicle
        If Not Exists(user) OrElse Not userAlive() Then Exit Sub
        Dim bIsInBike As Boolean = inBike()
        If Not jetpackEquipped OrElse bStunned OrElse Not playerWasAlive OrElse (user.IsInWater AndAlso Not bIgnoreWater) OrElse (Exists(playerVeh) AndAlso Not bIsInBike) OrElse user.IsGettingIntoAVehicle OrElse (Not bForce AndAlso ((user.IsRagdoll AndAlso Not user.IsInAir) OrElse user.IsGettingUp)) Then Exit Sub

        If Now().Subtract(Me.timerWaitTurnOnAgain).TotalMilliseconds < 2000 Then Exit Sub

        resetVar()
        If Not bJetPackOn Then

            ' The starting thrust is the current vehicle or ped velocity, so flight continues the
            ' existing motion; above 15, moveEase is set to 1 so thrust is at full strength at
            ' once.
            If Exists(Me.playerVeh) Then
                Me.velChange = playerVeh.Velocity
            Else
                Me.velChange = user.Velocity
            End If

            If Me.velChange.Length > 15 Then
                Me.moveEase = 1
            End If

            Native.Function.Call(CType(13312289524232936207UL, Hash), user)

            objAux.Rotation = user.Rotation

            objAux.IsVisible = False
            objSoundAux.IsVisible = False

            createProps()

            For Each obj In fakeJetpackProps
                obj.attachIdle(user, THelper.GetPedBoneIndex(user, 24818))
            Next

            soundObjectDist = soundObjectMinValue
            objSoundAux.IsVisible = False
            objSoundAux.FreezePosition = False
            objSoundAux.AttachTo(user, 0, New Vector3(0.0, 0.0, soundObjectDist), Vector3.Zero)

            user.IsVisible = True
            user.CanRagdoll = True
            If Not bIsInBike Then user.Task.ClearAllImmediately()
            playIdleAnim()

            If bPlayer Then
                GameplayCamera.Shake(CameraShake.SkyDiving, 0.1)
            End If
            timerWaitTurnOnAgain = Now()
            bJetPackOn = True
            setCollision(objAux, True, True)
            objAux.FreezePosition = False

            ' Sets objAux's physics parameters, with 500.0 as the first value and -1 for the rest.
            Native.Function.Call(Hash.SET_OBJECT_PHYSICS_PARAMS, objAux, 500.0, -1.0F, -1.0F, -1.0F, -1.0F, -1.0F, -1.0F, -1.0F, -1.0F, -1.0F, -1.0F)

            ' The hard speed cap is 20 above maxSpeed and is set on whichever body is moving;
            ' thrust itself already stops at maxSpeed.
            If Not bIsInBike Then
                Native.Function.Call(Hash.SET_ENTITY_MAX_SPEED, objAux, maxSpeed + 20)
            Else
                Native.Function.Call(Hash.SET_ENTITY_MAX_SPEED, playerVeh, maxSpeed + 20)
            End If

            ' Turning collision recording off and on resets it, so collisionCheck only sees
            ' collisions that happen after ignition.
            Native.Function.Call(Hash.SET_ENTITY_RECORDS_COLLISIONS, objAux, False)
            Native.Function.Call(Hash.SET_ENTITY_RECORDS_COLLISIONS, objAux, True)

            ' With gravity off, height depends only on the lift and hover forces applied in tick.
            Native.Function.Call(Hash.SET_ENTITY_HAS_GRAVITY, objAux, False)

        End If
    End Sub

    ''' <summary>
    ''' The forces act on the vehicle for bicycles, motorbikes and the two seashark models.
    ''' bRefreshNow rereads the current vehicle first.
    ''' </summary>
    Public Function inBike(Optional ByVal bRefreshNow As Boolean = False)
        If bRefreshNow Then playerVeh = user.CurrentVehicle
        ' Without bRefreshNow, the result reflects playerVeh as last cached, which tick refreshes
        ' at the start of every frame.
        Return Exists(playerVeh) AndAlso (playerVeh.Model.IsBicycle OrElse playerVeh.Model.IsBike OrElse playerVeh.Model.Hash = THelper.getHashKey("seashark") OrElse playerVeh.Model.Hash = THelper.getHashKey("seashark2"))
    End Function

    ''' <summary>
    ''' Detects crashes while the engine is on. A crash is a drop in speed of more than 7 in one
    ''' tick while objAux has hit something, or contact with water. A crash stuns the user: the
    ''' engine stops, the user ragdolls, and damage is applied. When the stun ends more than 2 units
    ''' above ground, the engine restarts.
    ''' </summary>
    Private Sub collisionCheck()
        If Not jetpackEquipped Then Exit Sub

        Dim bWaterHit As Boolean = False
        If Not inBike() Then
            bWaterHit = Not bIgnoreWater AndAlso objAux.IsInWater
        Else
            bWaterHit = Not bIgnoreWater AndAlso user.IsInWater
        End If

        If (Not bIgnoreCrash OrElse bWaterHit) AndAlso bJetPackOn Then
            Dim speedVector As Vector3 = jetpackSpeed
            ' Vertical speed counts at one tenth, so climbing or diving hard does not read as an
            ' impact.
            speedVector.Z *= 0.1
            Dim vLen As Double = speedVector.Length
            ' Negative values mean a slowdown; for example, going from 30 to 20 gives -10, which
            ' passes the -7 threshold.
            Dim vChange As Double = vLen - speedChange
            speedChange = vLen
            Dim bWall As Boolean = Native.Function.Call(Of Boolean)(Hash.HAS_ENTITY_COLLIDED_WITH_ANYTHING, objAux)
            If bWall Then
                Native.Function.Call(Hash.SET_ENTITY_RECORDS_COLLISIONS, objAux, False)
                Native.Function.Call(Hash.SET_ENTITY_RECORDS_COLLISIONS, objAux, True)
                ' A vehicle's own collisions are ignored: in a bike, bWall becomes False after the
                ' collision record is reset.
                bWall = Not inBike(True)
            End If
            If ((vChange < -7 AndAlso bWall) OrElse bWaterHit) AndAlso Now.Subtract(timerWaitTurnOnAgain).TotalMilliseconds > 3000 Then
                timerStunned = Now()
                bStunned = True
                ' Stun length is -15 times vChange, clamped to 2000 through 5000 ms; vChange -10
                ' gives 150, which becomes 2000, and vChange -200 gives 3000.
                timeStunned = System.Math.Max(2000, System.Math.Min(5000, vChange * -15))
                turnOffJetpack()
                If Not bWaterHit Then
                    Native.Function.Call(CType(13590422653806206188UL, Hash), user, 13, 0, 0)
                Else
                    Native.Function.Call(CType(13590422653806206188UL, Hash), user, 9, 0, 0)
                End If
                If Not disableDamageOnCrash Then
                    ' Damage equals the speed lost, with a minimum of 10; a drop of 25 deals 25.
                    Dim damage As Integer = System.Math.Max(vChange * -1, 10)
                    Native.Function.Call(Hash.APPLY_DAMAGE_TO_PED, user, damage, 0)
                End If
                user.ApplyForce(jetpackSpeed, Vector3.WorldNorth + Vector3.WorldEast)
            End If
        End If
        If bStunned Then
            ' The stun ends timeStunned ms after the crash. Until then, the ragdoll is reapplied
            ' whenever the user gets up.
            bStunned = Now.Subtract(timerStunned).TotalMilliseconds < timeStunned
            If Not user.IsRagdoll Then
                setPedToRagdoll(user, timeStunned, timeStunned, False, False, False)
                user.ApplyForce(Vector3.WorldUp * 2, Vector3.WorldNorth * 15)
                If bPlayer Then Native.Function.Call(CType(4344223702803483176UL, Hash), Game.Player, 1)
            End If
            If Not bStunned Then
                If user.Position.Z - getGroundPos(user.Position).Z > 2 Then
                    turnOnJetpack(True)
                End If
            End If
        End If


    End Sub

    ''' <summary>
    ''' Sets the thrust state for a fresh start: forwardCoef 0.5, zero thrust, and position
    ''' snapshots taken from objAux while flying or from the ped otherwise. speedChange is set to
    ''' the current speed, so the first collisionCheck sees no sudden drop.
    ''' </summary>
    Private Sub resetVar()
        Me.prevZPos = 0

        If Exists(objAux) AndAlso bJetPackOn Then
            speedChange = jetpackSpeed.Length
        Else
            speedChange = user.Velocity.Length
        End If

        Me.forwardCoef = 0.5
        velChange = Vector3.Zero

        If Exists(objAux) AndAlso bJetPackOn Then
            Me.prevXYPos = objAux.Position
        Else
            Me.prevXYPos = user.Position
        End If
        Me.prevXYPos.Z = 0

        If bPlayer Then
            ' The mouse position is captured so the first roll delta in tick is zero.
            lastMousePos = getMousePos()
        End If
    End Sub

    ''' <summary>
    ''' Takes this tick's position as the target for the altitude and horizontal holds, so
    ''' input-driven movement is not pulled back on the next tick.
    ''' </summary>
    Private Sub resetPosVariable()
        Me.prevZPos = objAux.Position.Z
        Me.prevXYPos = objAux.Position
        Me.prevXYPos.Z = 0
    End Sub

    ''' <summary>
    ''' Steers non-player users. The AI shoots while it has line of sight to target. objAux is
    ''' turned 5% per tick toward targetPos, with pitch clamped to ±25 degrees, and is pushed along
    ''' the ground contour until within 10 units.
    ''' </summary>
    Sub AITick()

        If bPlayer Then Exit Sub

        If bJetPackOn Then

            Dim camDir As Vector3

            If Exists(target) Then
                camDir = Vector3.Normalize(target.Position - objAux.Position)
                targetPos = target.Position
                If Native.Function.Call(Of Boolean)(Hash.HAS_ENTITY_CLEAR_LOS_TO_ENTITY, user, target) Then
                    ' Shooting starts on the first tick with line of sight and stays on until
                    ' sight is lost, because nothing else clears it while sight holds.
                    If Not tmpShooting Then
                        timerWaitAttackAgain = Now()
                    End If
                    If Now().Subtract(timerWaitAttackAgain).TotalMilliseconds < 1000 Then
                        tmpShooting = True
                    End If
                Else
                    timerWaitAttackAgain = Now()
                    tmpShooting = False
                End If
            Else
                tmpShooting = False
            End If

            If Me.targetPos <> Vector3.Zero Then


                Dim [to] As Vector3 = Vector3.Normalize(Me.targetPos - objAux.Position)

                Dim np As Vector3 = THelper.RotationToDirection(objAux.Rotation)
                np += ([to] - np) * 0.05
                Dim np2 As Vector3 = THelper.directionToRotation(np, 0)
                np2.X = System.Math.Max(-25, System.Math.Min(25, np2.X))

                objAux.Rotation = np2


                If Me.targetPos.DistanceTo(objAux.Position) > 10 Then
                    ' The push aims at the ground 20 units ahead plus 2 up, so the AI follows the
                    ' terrain instead of flying straight at the target.
                    Dim newDir As Vector3 = getGroundPos(objAux.Position + [to] * 20) + Vector3.WorldUp * 2
                    [to] = Vector3.Normalize(newDir - objAux.Position)
                    objAux.ApplyForce([to])


                Else
                    ' Once close, the destination is cleared and the rotation then decays by 10%
                    ' per tick; with target still set, it is restored on the next tick.
                    Me.targetPos = Vector3.Zero
                End If
            Else
                objAux.Rotation *= 0.9
            End If

        End If
    End Sub

    ''' <summary>
    ''' Takes the closest vehicle found by stealVehTick. It stops the engine, plays the steal
    ''' animation attached beside the driver, smashes the window, ejects the driver (or everyone
    ''' aboard a helicopter), and warps the user into the driver seat. canStealVeh is cleared first,
    ''' so one request triggers one attempt. A bike or seasharks restarts the jetpack afterward, and
    ''' the forces then act on that vehicle.
    ''' </summary>
    Sub stealVeh()
        If Not canStealVeh Then Exit Sub
        canStealVeh = False
        If Not Exists(closerVeh) Then Exit Sub

        Dim isInBike As Boolean
        With Me.closerVeh
            isInBike = .Model.IsBicycle OrElse .Model.IsBike OrElse (.Model.Hash = THelper.getHashKey("seashark")) OrElse (.Model.Hash = THelper.getHashKey("seashark2"))
        End With

        If bJetPackOn Then
            turnOffJetpack()
        End If
        Try
            If Exists(closerVeh) Then

                user.Task.ClearAllImmediately()
                Dim tmpPed As Ped = Me.closerVeh.GetPedOnSeat(VehicleSeat.Driver)

                Dim pos As Vector3 = tmpPed.GetOffsetInWorldCoords(Vector3.Zero)


                ' The driver's position is converted to vehicle space and moved 1 unit along -X,
                ' giving the attach point beside the driver seat.
                Dim openPos As Vector3 = Native.Function.Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_GIVEN_WORLD_COORDS, closerVeh, pos.X, pos.Y, pos.Z)
                openPos.X -= 1.0F
                Native.Function.Call(Hash.SET_VEHICLE_DOOR_OPEN, Me.closerVeh, 0, 0, 0)
                setCollision(user, False)
                user.AttachTo(Me.closerVeh, 0, openPos, Vector3.Zero)

                THelper.anim_requestDict(sDictStealVeh2.dict)

                Dim animFileName As String = sAnimStealVeh2
                Dim animPt As Double = 0.19
                Dim animPt2 As Double = 0.65
                Dim animFlag As Short = 0
                Dim animSpeed As Double = 2
                Dim animDict As THelper.TAnimDict = sDictStealVeh2

                If isInBike Then
                    animDict = sDictStealVehBike
                    THelper.anim_requestDict(sDictStealVehBike.dict)
                    animFileName = sAnimStealVehBike
                    animPt = 0.15
                    animPt2 = 0.3
                    animFlag = 48
                    animSpeed = 1.2
                    user.AttachTo(closerVeh, 0, openPos + Vector3.RelativeRight * 0.5, New Vector3(0, 0, -25))
                End If

                anim_playPedAnim(user, animDict.dict, animFileName, 8, animFlag, True)


                Script.Wait(50)
                Me.closerVeh.SmashWindow(VehicleWindow.FrontLeftWindow)

                ' The animation runs at double speed (1.2 on bikes) until its grab point, and only
                ' then is the driver removed.
                Do While THelper.anim_isPlayingPedAnim(user, animDict.dict, animFileName, animPt)
                    Script.Wait(10)
                    anim_setAnimSpeed(user, animDict.dict, animFileName, animSpeed)
                Loop

                If Not Me.closerVeh.Model.IsHelicopter Then

                    tmpPed.Task.ClearAll()
                    tmpPed.Task.ClearSecondary()
                    tmpPed.AlwaysKeepTask = False
                    tmpPed.AlwaysKeepTask = True
                    Native.Function.Call(Hash.TASK_LEAVE_VEHICLE, tmpPed, closerVeh, 4096)


                    tmpPed.CanRagdoll = True
                    If tmpPed.Health < 0 Then tmpPed.Task.ClearAllImmediately()

                    ' The ejected ped gets health 4000 so they survive being dragged out.
                    Native.Function.Call(Hash.SET_ENTITY_HEALTH, tmpPed, 3000 + 1000, 0)

                Else
                    Do While THelper.anim_isPlayingPedAnim(user, animDict.dict, animFileName, 0.35)
                        Script.Wait(10)
                        anim_setAnimSpeed(user, animDict.dict, animFileName, animSpeed)
                    Loop
                    tmpPed.Task.ClearAllImmediately()
                    Native.Function.Call(Hash.SET_ENTITY_HEALTH, tmpPed, 3000 + 1000, 0)

                End If
                Do While THelper.anim_isPlayingPedAnim(user, animDict.dict, animFileName, animPt2)
                    Script.Wait(10)
                    pos.X += 0.01
                    user.AttachTo(closerVeh, 0, pos, Vector3.Zero)
                    anim_setAnimSpeed(user, animDict.dict, animFileName, 1.5)
                Loop
                Native.Function.Call(Hash.SET_PED_INTO_VEHICLE, user, closerVeh, -1)
                Script.Wait(200)
                Dim startTime1 As DateTime = Now()

                ' SET_PED_INTO_VEHICLE may not take effect at once, so the warp is retried every
                ' 100 ms for up to 1 second.
                Do While Not (user.CurrentVehicle = closerVeh) AndAlso Now.Subtract(startTime1).TotalMilliseconds < 1000

                    user.Task.WarpIntoVehicle(closerVeh, VehicleSeat.Driver)
                    Script.Wait(100)
                Loop

                Script.Wait(100)
                If tmpPed.CurrentVehicle = closerVeh Then
                    tmpPed.Task.ClearAllImmediately()
                End If

                If Me.closerVeh.Model.IsHelicopter Then

                    ' In a helicopter, seats 0 to 10 are checked, and every living occupant is
                    ' told to leave.
                    For j As Short = 0 To 10
                        tmpPed = Me.closerVeh.GetPedOnSeat(j)
                        If Exists(tmpPed) AndAlso tmpPed.Health >= 0 Then

                            tmpPed.Task.ClearAll()
                            tmpPed.Task.ClearSecondary()
                            tmpPed.AlwaysKeepTask = False
                            tmpPed.AlwaysKeepTask = True
                            Native.Function.Call(Hash.TASK_LEAVE_VEHICLE, tmpPed, closerVeh, 4096)

                            tmpPed.CanRagdoll = True
                            Native.Function.Call(Hash.SET_ENTITY_HEALTH, tmpPed, 3000 + 1000, 0)

                        End If
                    Next

                End If
                setCollision(user)
                user.CanRagdoll = True
                closerVeh = Nothing
            End If
        Catch ex As Exception
            ' If any step throws, for example when there is no driver, collision is restored and
            ' the user is placed in the driver seat directly.
            Try
                setCollision(user)
                Native.Function.Call(Hash.SET_PED_INTO_VEHICLE, user, closerVeh, -1)
            Catch
            End Try
        End Try

        If isInBike Then
            Me.playerVeh = Me.closerVeh
            turnOnJetpack()
        End If

    End Sub

    ''' <summary>
    ''' Every 200 counter units (6 ticks per cycle), it finds the nearest vehicle within 7 units,
    ''' ignoring the user's own vehicle. Every 30 units, it enables stealing when the user is within
    ''' 1.5 of the driver with less than 0.7 height difference, and the vehicle is not a train.
    ''' </summary>
    Private Sub stealVehTick()
        Try
            If timeCounter Mod 200 = 0 Then
                closerVeh = World.GetClosestVehicle(user.Position, 7.0)
                If Exists(closerVeh) AndAlso closerVeh = user.CurrentVehicle Then
                    closerVeh = Nothing
                End If
            End If
            If timeCounter Mod 30 = 0 AndAlso Exists(Me.closerVeh) Then

                Dim pedInSeat As Ped
                Dim pos As Vector3
                pedInSeat = Me.closerVeh.GetPedOnSeat(VehicleSeat.Driver)
                pos = pedInSeat.GetOffsetInWorldCoords(Vector3.Zero)

                canStealVeh = (Not Me.closerVeh.Model.IsTrain AndAlso World.GetDistance(pos, user.Position) < 1.5 AndAlso System.Math.Abs(pos.Z - user.Position.Z) < 0.7)

                If canStealVeh AndAlso bPlayer Then
                    UI.ShowSubtitle("Press Enter Vehicle button to steal the vehicle...", 45)
                End If

            End If

        Catch
            ' A missing driver makes the driver lookup throw, which clears the candidate.
            closerVeh = Nothing
            canStealVeh = False
        End Try


    End Sub

    ''' <summary>
    ''' Drops the pack as a free physics object. For a player not in a bike, the take-off clip plays
    ''' first while the exhaust keeps firing. The engine stops, the other props attach to jpbase,
    ''' and jpbase is released with gravity and most of the flight speed. The dropped props stay in
    ''' the world until the next toggleJetpack clears them with removeProps.
    ''' </summary>
    Public Sub detachJetpack()
        If bPlayer Then
            If Not inBike(True) Then
                anim_requestDict(Me.animsetPutOff.dict)
                anim_playPedAnim(user, Me.animsetPutOff.dict, "lose", 8, 48, False)
                Script.Wait(50)
                ' The clip starts at 10% and plays at 1.5x, so the release happens quickly.
                anim_setAnimTime(user, Me.animsetPutOff.dict, "lose", 0.1)
                anim_setAnimSpeed(user, Me.animsetPutOff.dict, "lose", 1.5)
                Do While anim_isPlayingPedAnim(user, Me.animsetPutOff.dict, "lose", 0.12)
                    Script.Wait(10)
                    handlePTFX()
                Loop
            End If
            playSoundFromEntity(-1, "FRANKLINS_HOUSE_SECURITY_LIGHT_OFF", user, "")
            If Not inBike() Then
                Do While anim_isPlayingPedAnim(user, Me.animsetPutOff.dict, "lose", 0.16)
                    Script.Wait(10)
                    handlePTFX()
                Loop
            End If
        End If
        If bJetPackOn Then
            turnOffJetpack()
            ' Without jpbase nothing can be dropped, so the pack is unequipped instead;
            ' jetpackEquipped is still True here, so toggleJetpack takes its unequip path.
            If Not Exists(jpbase) Then
                toggleJetpack()
                Exit Sub
            End If
        End If

        If Not inBike() OrElse Not Exists(playerVeh) Then
            jetpackSpeed = objAux.Velocity
        Else
            jetpackSpeed = playerVeh.Velocity
        End If

        For Each obj In fakeJetpackProps
            Try
                If obj.obj <> jpbase Then
                    obj.attachFlying(jpbase, 0)
                End If
            Catch
            End Try
        Next
        setCollision(jpbase, True, True)
        jpbase.Detach()
        Native.Function.Call(Hash.SET_OBJECT_PHYSICS_PARAMS, jpbase, 350.0, -1.0F, -1.0F, -1.0F, -1.0F, -1.0F, -1.0F, -1.0F, -1.0F, -1.0F, 0)
        Native.Function.Call(Hash.SET_ENTITY_HAS_GRAVITY, jpbase, True)
        ' The pack keeps 98% of the flight velocity, plus 1 downward and 1 along its own facing,
        ' so it tumbles away from the user.
        jpbase.Velocity = jetpackSpeed * 0.98 + Vector3.WorldDown + THelper.RotationToDirection(jpbase.Rotation) * 1
        If bPlayer Then
            Do While THelper.anim_isPlayingPedAnim(user, Me.animsetPutOff.dict, "lose", 0.2)
                Script.Wait(10)
            Loop
            user.Task.ClearAnimation(Me.animsetPutOff.dict, "lose")

        End If

        ' With the flag cleared, tick stops re-attaching and maintaining the props.
        jetpackEquipped = False

    End Sub

    ''' <summary>
    ''' Per-frame driver that the caller must run every frame. It updates state, runs periodic
    ''' upkeep, and while the engine is on applies all flight forces. Early exits in the explosion
    ''' check skip the timeCounter increment for that frame.
    ''' </summary>
    Sub tick()

        Dim bAlive As Boolean = userAlive()
        ' Coming back alive while still equipped (a respawn) removes the leftover pack.
        If jetpackEquipped AndAlso Not playerWasAlive AndAlso bAlive Then
            turnOffJetpack()
            removeProps()
        End If
        playerWasAlive = bAlive
        If bJetPackOn AndAlso Not playerWasAlive Then
            turnOffJetpack()
        End If

        Me.playerVeh = user.CurrentVehicle
        Dim bIsInBike As Boolean = inBike()
        ' Leaving a bike in flight moves the forces back to objAux. If the user is still upright,
        ' the engine restarts after 200 ms; if ragdolling, they take damage of speed*0.1 clamped
        ' to 5 through 30, so speed 100 deals 10.
        If wasInBike AndAlso Not bIsInBike Then
            If jetpackEquipped AndAlso bJetPackOn Then
                turnOffJetpack()
                If Not user.IsRagdoll Then
                    Script.Wait(200)
                    turnOnJetpack(True)
                Else
                    If Not disableDamageOnCrash Then
                        Dim damage As Integer = System.Math.Min(30, System.Math.Max(5, jetpackSpeed.Length * 0.1))
                        Native.Function.Call(Hash.APPLY_DAMAGE_TO_PED, user, damage, 0)
                    End If
                End If
            End If
        ElseIf Not wasInBike AndAlso bIsInBike Then
            If bPlayer AndAlso jetpackEquipped Then
                UI.ShowSubtitle("Hold " & getControlName(86) & " to toggle Jetpack engine on/off.")
            End If
        End If

        ' The bike state is remembered, so the transition checks above run only on the tick when
        ' it changes.
        Me.wasInBike = bIsInBike

        If jetpackEquipped Then
            AITick()

            stealVehTick()
            If Not bJetPackOn Then
                jetpackSpeed = user.Velocity
            ElseIf Not bIsInBike Then
                jetpackSpeed = objAux.Velocity
            Else
                jetpackSpeed = playerVeh.Velocity
            End If

            groundPos = getGroundPos(user.Position)

            If bPlayer AndAlso playerWasAlive Then
                TMenu.drawRect(0.0425 + hudOffset_x, 0.79 + hudOffset_y, 0.068, 0.053, Color.FromArgb(100, 50, 200, 255))
                TMenu.drawRect(0.0425 + hudOffset_x, 0.79 + hudOffset_y, 0.065, 0.05, Color.FromArgb(150, 0, 0, 0))
                TMenu.drawText("Speed: " & System.Math.Round(jetpackSpeed.Length, 0), 0.0125 + hudOffset_x, 0.767 + hudOffset_y, Color.White, False, True, 0.3, 0)
                TMenu.drawText("Height: " & System.Math.Round(user.Position.Z - groundPos.Z, 1), 0.0125 + hudOffset_x, 0.79 + hudOffset_y, Color.White, False, True, 0.3, 0)
            End If

            ' Engine failure lasts until 5000 ms after the last tick spent above maxHeight.
            If objAux.Position.Z > maxHeight Then
                timerEngineFail = Now()
                bEngineFail = True
            End If

            If bEngineFail Then
                bEngineFail = Now().Subtract(timerEngineFail).TotalMilliseconds < 5000
            End If

            If bJetPackOn AndAlso timeCounter Mod 1000 = 0 Then
                If Not bIsInBike Then
                    Native.Function.Call(Hash.SET_ENTITY_MAX_SPEED, objAux, maxSpeed + 20)
                Else
                    Native.Function.Call(Hash.SET_ENTITY_MAX_SPEED, playerVeh, maxSpeed + 20)
                End If
            End If

            ' Upkeep that runs on the two ticks per cycle when the counter is 0 or 1000. It keeps
            ' objAux weightless, removes the parachute during flight, recreates missing props and
            ' reattaches them, and drops entries whose calls throw.
            If timeCounter Mod 1000 = 0 Then
                If bJetPackOn Then
                    Native.Function.Call(Hash.SET_ENTITY_HAS_GRAVITY, objAux, False)
                    Dim parachuteHash As Integer = Native.Function.Call(Of Integer)(Hash.GET_HASH_KEY, "GADGET_PARACHUTE")
                    If Native.Function.Call(Of Boolean)(Hash.HAS_PED_GOT_WEAPON, user, parachuteHash, 0) Then
                        reEquipParachute = True

                        Native.Function.Call(Hash.REMOVE_WEAPON_FROM_PED, user, parachuteHash)

                    End If
                End If
                Native.Function.Call(CType(14769305104806538425UL, Hash), objAux)
                Native.Function.Call(CType(14769305104806538425UL, Hash), objSoundAux)
                If fakeJetpackProps.Count = 0 Then createProps()

                If fakeJetpackProps.Count > 0 Then
                    For i As Short = fakeJetpackProps.Count - 1 To 0 Step -1
                        Try
                            Dim obj As TFakeJetpack = fakeJetpackProps.Item(i)

                            Dim boneID As Integer = Native.Function.Call(Of Integer)(CType(5170871713518273099UL, Hash), user)
                            Native.Function.Call(CType(5949884333633149191UL, Hash), obj.obj, boneID)
                            ' A player's props stay attached as they are; AI props are always put
                            ' back in the idle pose.
                            If Not obj.obj.IsAttached() OrElse Not bPlayer Then
                                obj.attachIdle(user, THelper.GetPedBoneIndex(user, 24818))
                            End If

                            setCollision(obj.obj, False, False)

                            ' Visibility is switched off and back on as part of this refresh.
                            obj.obj.IsVisible = False
                            obj.obj.IsVisible = True

                        Catch
                            fakeJetpackProps.RemoveAt(i)
                        End Try
                    Next
                End If

                Dim propHidden As Boolean = False
                Dim bEngineWasOn As Boolean = bJetPackOn

                ' If any prop is invisible, the pack is rebuilt with two fast toggles: the first
                ' unequips, the second re-equips and restarts the engine only if it was running.
                For Each obj In fakeJetpackProps
                    Try
                        If Not obj.obj.IsVisible Then
                            propHidden = True
                            Exit For
                        End If
                    Catch
                    End Try
                Next
                If propHidden Then

                    toggleJetpack(True)
                    toggleJetpack(True, bEngineWasOn)

                End If
                ' Flight adds 10 armor per upkeep pass while armor is below 100.
                If bJetPackOn Then
                    If user.Armor < 100 Then
                        user.Armor += 10
                    End If
                End If

            End If

            Dim reloading As Boolean = False
            Try
                ' The timer resets on every tick without reloading, so reloading only counts after
                ' more than 500 ms of continuous reloading, or for 500 ms after a weapon switch.
                If Not Native.Function.Call(Of Boolean)(Hash.IS_PED_RELOADING, user) Then
                    timerReloading = Now()
                End If
            Catch
                timerReloading = Now()
            End Try

            reloading = Now().Subtract(timerReloading).TotalMilliseconds > 500
            If Not reloading Then
                reloading = Now().Subtract(Me.timerSinceWeaponChange).TotalMilliseconds < 500
            End If
            Dim currWeapon As WeaponHash = user.Weapons.Current.Hash

            If currWeapon <> Me.previousWeapon Then
                Me.timerSinceWeaponChange = Now()
                Me.previousWeapon = currWeapon
            End If
            ' During a reload the flight clips are cleared so the reload animation can play;
            ' bRestoreAnims reapplies the pose afterwards.
            If bJetPackOn AndAlso reloading Then
                bRestoreAnims = True
                If anim_isPlayingPedAnim(user, Me.animIdleUBd.dict, "horny_biker_loop", 1) Then
                    user.Task.ClearAnimation(Me.animIdleUBd.dict, "horny_biker_loop")
                    user.Task.ClearAnimation(Me.animChute.dict, "chute_idle_right")
                End If
            ElseIf bRestoreAnims Then
                bRestoreAnims = False
                playIdleAnim(True)
            End If

            If bJetPackOn AndAlso timeCounter Mod 500 = 0 AndAlso Not tmpAiming AndAlso Not reloading Then
                checkAnim()
            End If


            If bJetPackOn Then

                If timeCounter Mod 1000 = 0 AndAlso bPlayer Then
                    ' Shake strength is forwardCoef*0.05 clamped to 0.1 through 1.2; forwardCoef
                    ' 10 gives 0.5.
                    GameplayCamera.Shake(CameraShake.SkyDiving, System.Math.Min(1.2, System.Math.Max(0.1, forwardCoef * 0.05)))
                End If


            End If

            If Not tmpAiming Then timerNotAiming = Now()
            ' Firing an explosive weapon opens a 1000 ms window in which nearby explosions do not
            ' knock the user down.
            If tmpShooting Then
                Dim explosiveWeapon As Boolean
                Select Case user.Weapons.Current.Hash
                    Case WeaponHash.HomingLauncher, WeaponHash.RPG
                        explosiveWeapon = True
                    Case WeaponHash.Firework
                        explosiveWeapon = True
                    Case Else
                        explosiveWeapon = False
                End Select

                If explosiveWeapon Then
                    timerIgnoreExplosions = Now()
                End If

            End If

            collisionCheck()



        Else
            ' While unequipped, the engine flag stays off, and any parachute taken during flight
            ' is given back once.
            bJetPackOn = False
            If Me.reEquipParachute Then
                Me.reEquipParachute = False
                Dim parachuteHash As Integer = Native.Function.Call(Of Integer)(Hash.GET_HASH_KEY, "GADGET_PARACHUTE")
                Native.Function.Call(Hash.GIVE_WEAPON_TO_PED, user, parachuteHash, 1, 0, 0)
            End If
        End If

        If bJetPackOn AndAlso Exists(Me.objAux) Then
            handlePTFX()

            If Not bIgnoreExplosions AndAlso Now().Subtract(Me.timerIgnoreExplosions).TotalMilliseconds > 1000 Then
                Dim curPos As Vector3 = user.Position

                ' Any explosion within 5 units stops the engine and ragdolls the user for 3000 ms,
                ' unless it is one of the listed explosion types.
                If expInArea(curPos, 5, -1) Then
                    If Not (expInArea(curPos, 5, 20) OrElse expInArea(curPos, 5, 21) OrElse
                           expInArea(curPos, 5, 22) OrElse expInArea(curPos, 5, 19) OrElse
                           expInArea(curPos, 5, 11) OrElse expInArea(curPos, 5, 24) OrElse
                           expInArea(curPos, 5, 12) OrElse expInArea(curPos, 5, 14) OrElse
                           expInArea(curPos, 5, 30) OrElse expInArea(curPos, 5, 13)) Then
                        turnOffJetpack()
                        setPedToRagdoll(user, 3000, 3000, False, False, False)
                        Exit Sub
                    End If

                End If
            End If


            If tmpMoveFwd Then
                timerSinceLastFwdDown = Now()

            End If

            ' Forward input is latched for 500 ms, so brief releases do not drop thrust.
            tmpMoveFwd = Now().Subtract(Me.timerSinceLastFwdDown).TotalMilliseconds < 500

            If tmpMoveBwd OrElse tmpMoveFwd OrElse tmpMoveLeft OrElse tmpMoveRight OrElse tmpCrouch OrElse tmpSprint Then
                ' moveEase rises by 0.01 per tick with any input. Without input it falls by 0.05
                ' per tick below speed 35 and by 0.001 above, so fast flight keeps its momentum.
                If moveEase < 1 Then moveEase += 0.01
            ElseIf moveEase > 0 Then
                If jetpackSpeed.Length < 35 Then
                    moveEase -= 0.05
                Else
                    moveEase -= 0.001
                End If
            End If
            If Not tmpMoveFwd AndAlso forwardCoef > 0.3 Then
                ' Without forward input, forwardCoef loses 10% per tick down to 0.3; starting from
                ' 2.0, it reaches the floor after about 19 ticks.
                forwardCoef *= 0.9
                If forwardCoef < 0.3 Then forwardCoef = 0.3
            End If

            If Not bIsInBike Then
                ' Aiming a weapon clears the flight pose and reattaches the ped 0.6 higher, so the
                ' normal aim animation can play. Otherwise the pose is restored unless a reload is
                ' in progress.
                If tmpAiming AndAlso user.Weapons.Current.Hash <> WeaponHash.Unarmed Then
                    If anim_isPlayingPedAnim(user, Me.animIdleUBd.dict, "horny_biker_loop", 1) Then
                        user.Task.ClearAnimation(Me.animIdleUBd.dict, "horny_biker_loop")
                        user.Task.ClearAnimation(Me.animChute.dict, "chute_idle_right")
                        user.Detach()
                        user.AttachTo(objAux, 0, New Vector3(0.0, -0.2, 0.6), Vector3.Zero)
                    End If

                Else
                    If Not bRestoreAnims AndAlso Not anim_isPlayingPedAnim(user, Me.animChute.dict, "chute_idle_right", 1) Then
                        playIdleAnim(True)
                    End If
                End If
            End If

            Dim speed As Double = jetpackSpeed.Length

            If bEngineFail Then
                ' During engine failure, the sound prop jumps to a random offset between 0 and -2
                ' each tick.
                soundObjectDist = TRandom.NextDouble * -2
                objSoundAux.AttachTo(user, 0, New Vector3(0.0, 0.0, soundObjectDist), Vector3.Zero)
            Else
                If tmpMoveFwd Then
                    ' Forward flight moves the sound offset up by forwardCoef, up to a maximum of
                    ' 0; afterwards it eases back down by 0.5 per tick.
                    soundObjectDist = soundObjectMinValue + forwardCoef
                    If soundObjectDist > 0 Then soundObjectDist = 0
                    objSoundAux.AttachTo(user, 0, New Vector3(0.0, 0.0, soundObjectDist), Vector3.Zero)

                End If
            End If

            If soundObjectDist > soundObjectMinValue Then
                soundObjectDist -= 0.5
                objSoundAux.AttachTo(user, 0, New Vector3(0.0, 0.0, soundObjectDist), Vector3.Zero)
            End If

            ' Visibility is enforced every tick, because the game can change it.
            objAux.IsVisible = False
            For Each obj In Me.fakeJetpackProps
                obj.obj.IsVisible = True
            Next
            user.IsVisible = True
            objSoundAux.IsVisible = False

            Dim mouseRotHeading As Vector3 = getCamRot()
            ' Pitch is limited to ±0.35 times speed, so slow flight stays level; at speed 20 the
            ' limit is ±7 degrees.
            mouseRotHeading.X = System.Math.Max(speed * -0.35, System.Math.Min(speed * 0.35, mouseRotHeading.X))

            If tmpAiming OrElse lookingBehind Then
                mouseRotHeading.X *= 0.9
                rotOffset *= 0.9
            End If

            ' Adds 5 degrees to the yaw used for the movement direction.
            mouseRotHeading.Z += 5.0F

            Dim movementRot As Vector3 = RotationToDirection(mouseRotHeading + rotOffset)
            Dim currVelHeading As Vector3 = RotationToDirection(objAux.Rotation)

            If bIsInBike Then
                currVelHeading = RotationToDirection(playerVeh.Rotation)
            End If

            lookingBehind = bPlayer AndAlso Now.Subtract(timerLookBehind).TotalMilliseconds < 500


            Dim lastVelChange As Vector3 = Me.velChange

            ' Below 1 unit above ground, objAux is lifted by 1 minus the height; at 0.4 the lift
            ' is 0.6.
            Dim zDiff As Double = Me.objAux.Position.Z - getGroundPos(objAux.Position).Z

            If Not bIsInBike AndAlso zDiff < 1 Then
                objAux.ApplyForce(Vector3.WorldUp * (1 - zDiff))
                Me.prevZPos = objAux.Position.Z
            End If

            If bIsInBike Then

                Dim heading As Vector3 = RotationToDirection(playerVeh.Rotation)

                ' Bike steering is skipped while either of these two native checks returns true.
                Dim changeHead As Boolean = Native.Function.Call(Of Boolean)(CType(12777102243323636200UL, Hash)) OrElse Native.Function.Call(Of Boolean)(CType(14744560268273159113UL, Hash))

                If jetpackSpeed.Length < Me.maxSpeed AndAlso Not bEngineFail Then
                    ' Bike thrust acts along the vehicle's heading and is scaled by forwardCoef,
                    ' moveEase and 0.1, until speed reaches maxSpeed.
                    playerVeh.ApplyForce(heading * Me.forwardCoef * Me.moveEase * 0.1)
                End If

                If Not changeHead Then

                    If Not bEngineFail Then
                        ' Lift grows with pitch, and faster above 1 degree: at pitch 10 with
                        ' forwardCoef 2 the lift is 0.4, and at -10 it is -0.02.
                        If mouseRotHeading.X > 1.0 Then
                            playerVeh.ApplyForce(Vector3.WorldUp * mouseRotHeading.X * 0.02 * Me.forwardCoef)
                        Else
                            playerVeh.ApplyForce(Vector3.WorldUp * mouseRotHeading.X * 0.001 * Me.forwardCoef)
                        End If
                    End If
                    ' The vehicle is turned toward the camera direction, 5% per tick, only when it
                    ' is more than 5 units above ground or pitched above 15 degrees.
                    If playerVeh.Position.Z - getGroundPos(Me.playerVeh.Position).Z > 5 OrElse mouseRotHeading.X > 15 Then
                        Dim finalRot As Vector3 = RotationToDirection(playerVeh.Rotation)
                        finalRot.X += (movementRot.X - finalRot.X) * 0.05
                        finalRot.Y += (movementRot.Y - finalRot.Y) * 0.05
                        finalRot.Z += (movementRot.Z - finalRot.Z) * 0.05
                        playerVeh.Rotation = directionToRotation(finalRot, rotOffset.Y)
                    End If

                End If

            Else
                If jetpackSpeed.Length < Me.maxSpeed AndAlso Not bEngineFail Then
                    objAux.ApplyForce(Me.velChange * CSng(Me.forceCoef) * Me.moveEase)
                End If
            End If

            ' During engine failure, the thrust vector just mirrors the actual speed, and objAux
            ' is pushed down, so the user falls.
            If bEngineFail Then
                Me.velChange = jetpackSpeed
                If Not bIsInBike Then objAux.ApplyForce(Vector3.WorldDown)
            End If

            ' The thrust vector decays by 2% per tick below speed 35, and hardly at all above.
            If jetpackSpeed.Length < 35 Then
                Me.velChange *= 0.98
            Else
                Me.velChange *= 0.99999
            End If

            If Not bIsInBike Then

                ' Sprint climbs and crouch descends, with a force of 0.65 scaled by moveEase.
                If Me.tmpSprint Then
                    If Not bEngineFail Then
                        objAux.ApplyForce(Vector3.WorldUp * 0.65 * Me.moveEase)
                    End If
                    Me.resetPosVariable()
                ElseIf Me.tmpCrouch Then
                    If Not bEngineFail Then
                        objAux.ApplyForce(Vector3.WorldUp * -0.65 * Me.moveEase)
                    End If
                    Me.resetPosVariable()
                Else

                    ' Altitude hold: if the height moved more than the tolerance since last tick,
                    ' a 0.25 force pushes it back. For a player within 2 units of ground the
                    ' tolerance drops from 0.05 to 0.0025.
                    Dim dimValue As Double = 0.05
                    If bPlayer Then
                        If objAux.Position.Z - getGroundPos(objAux.Position).Z < 2 Then
                            dimValue = 0.0025
                        End If
                    End If
                    If System.Math.Abs(Me.prevZPos - objAux.Position.Z) > dimValue Then
                        If Not bEngineFail Then
                            If Me.prevZPos - objAux.Position.Z > 0 Then
                                objAux.ApplyForce(Vector3.WorldUp * 0.25)
                            Else
                                objAux.ApplyForce(Vector3.WorldDown * 0.25)
                            End If
                        End If
                    End If
                End If

                mouseRotHeading = getCamRot()


                If Me.tmpMoveFwd Then
                    ' Forward input moves the thrust 20% per tick toward the camera direction
                    ' times 10*forwardCoef. With forwardCoef 2, the target is 20, so starting from
                    ' zero the first tick gives 4. Pitch tilts by 0.5*forwardCoef.
                    Me.velChange += ((RotationToDirection(mouseRotHeading) * 10 * forwardCoef) - velChange) * 0.2
                    Me.rotOffset.X -= 1 * forwardCoef * 0.5
                    Me.resetPosVariable()

                End If

                If Me.tmpMoveBwd Then
                    ' Backward thrust has a fixed strength of 10 and does not scale with
                    ' forwardCoef.
                    Me.velChange += ((RotationToDirection(mouseRotHeading) * -10) - velChange) * 0.2
                    Me.rotOffset.X += 1 * forwardCoef * 0.5
                    Me.resetPosVariable()

                End If

                If Me.tmpMoveLeft Then
                    ' Strafing pushes 5 to the side and 1 up, scaled by forceCoef, and adds 1
                    ' degree of roll per tick.
                    Dim sidePos As Vector3 = Native.Function.Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, objAux, -1.0, 0, 0)
                    If Not bEngineFail Then
                        objAux.ApplyForce(((Vector3.Normalize(sidePos - objAux.Position) * 5) + (Vector3.WorldUp * 1)) * forceCoef)
                    End If

                    Me.rotOffset.Y -= 1
                    Me.resetPosVariable()

                ElseIf Me.tmpMoveRight Then

                    Dim sidePos As Vector3 = Native.Function.Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS, objAux, 1.0, 0, 0)
                    If Not bEngineFail Then
                        objAux.ApplyForce(((Vector3.Normalize(sidePos - objAux.Position) * 5) + (Vector3.WorldUp * 1)) * forceCoef)
                    End If
                    Me.rotOffset.Y += 1
                    Me.resetPosVariable()
                End If

                ' Horizontal hold: without move input, objAux is pushed back toward where it was
                ' last tick; the vertical part of the pull is dropped.
                Dim xyForce As Vector3 = Vector3.Normalize(prevXYPos - objAux.Position)
                xyForce.Z = 0
                If xyForce.Length > 0 Then
                    If Not bEngineFail Then
                        objAux.ApplyForce(xyForce * 5)
                    End If
                End If

            End If

            ' The snapshot is retaken at the end of every tick, so each hold only resists motion
            ' since the previous frame.
            Me.resetPosVariable()

            ' Pitch limit is 20*forwardCoef up to 45; forwardCoef 0.5 allows 10 degrees, and 3
            ' reaches the cap.
            Dim maxPitch As Double = 20 * Me.forwardCoef
            maxPitch = System.Math.Min(45, maxPitch)

            ' Horizontal mouse motion becomes roll; moving the mouse 50 pixels to the left adds 1
            ' degree.
            If Not lookingBehind AndAlso bPlayer Then
                Dim currMousePos As Vector2 = getMousePos()
                Dim currX As Integer = currMousePos.X
                Dim diffX As Integer = CInt(lastMousePos.X - currX)
                lastMousePos.X = currX
                Me.rotOffset.Y += diffX * -0.02
            End If

            ' Roll limit is 15 minus half the speed, floored at 0; at speed 10 it is 5 degrees,
            ' and from speed 30 upward roll is held at 0.
            Dim maxRoll As Double = System.Math.Max(0, 15 - (jetpackSpeed.Length * 0.5))

            Me.rotOffset.X = System.Math.Max(maxPitch * -1, System.Math.Min(CDbl(Me.rotOffset.X), maxPitch))
            Me.rotOffset.Y = System.Math.Max(maxRoll * -1, System.Math.Min(CDbl(Me.rotOffset.Y), maxRoll))

            Me.rotOffset *= 0.97


            If Not lookingBehind Then
                ' The heading turns 10% per tick toward the movement direction. While looking
                ' behind, this tick's thrust changes are discarded.
                currVelHeading = Vector3.Lerp(currVelHeading, movementRot, 0.1)
            Else
                velChange = lastVelChange
            End If

            ' Only the player's objAux is turned here; AI rotation comes from AITick.
            If Not bIsInBike AndAlso bPlayer Then
                Me.objAux.Rotation = directionToRotation(currVelHeading, Me.rotOffset.Y)
            End If
        End If

        ' The counter runs through 0, 10, up to 1000, and then wraps, a 101-tick cycle: mod 1000
        ' hits twice per cycle, mod 500 three times, and mod 200 six times.
        timeCounter += 10
        If timeCounter > 1000 Then timeCounter = 0
    End Sub

    ''' <summary>
    ''' Raises forwardCoef; the caller uses it for speed-up input. Bikes and hold mode add a small
    ''' step per call: from 0.5, one call gives 0.50575. Press mode adds 0.1, and above 2 it also
    ''' multiplies by 1.1: 1.95 becomes 2.255. The result is capped at maxSpeed, and the function
    ''' does nothing during engine failure.
    ''' </summary>
    Sub speedInc()
        Dim bIsInBike As Boolean = inBike()
        If bEngineFail Then Exit Sub
        If bIsInBike OrElse speedIncMode = 1 Then
            Me.forwardCoef *= 1.0015
            Me.forwardCoef += 0.005
        Else
            Me.forwardCoef += 0.1
            If Me.forwardCoef > 2 Then
                Me.forwardCoef *= 1.1
            End If
        End If
        If Me.forwardCoef > Me.maxSpeed Then Me.forwardCoef = Me.maxSpeed

    End Sub


End Class
