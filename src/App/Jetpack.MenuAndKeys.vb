' Runs the jetpack script's menu, hotkeys and periodic upkeep, and creates jetpack pilots. Key
' presses go through keyDown into fakeKeyDown, which handles the equip and engine hotkeys and,
' while the menu is open, the selected menu item. timer100msTick does light work every 100 ms,
' calls missionSubTick whenever msCounter is a multiple of 500, and does heavier checks when
' msCounter reaches 1000. Those heavier checks include jetpack cop spawning and clearing jetpacks
' after an arrest. The members share jetpackList, copsInJetPacksList and playerJetPack.
Imports System.XML
Imports GTA
Imports GTA.Native
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Media
Imports NAudio
Imports NAudio.Wave

Partial Public Class Jetpack
    Inherits Script

    ''' <summary>
    ''' Builds a TJetPack with its engine running and a green blip, then places the pilot dist units
    ''' out from the camera. A named model is spawned; with an empty model, an existing alive,
    ''' off-screen male ped in the player's room who is not already a pilot is reused instead.
    ''' </summary>
    Private Function createJetpackPilot(sModel As String, Optional dist As Double = 50.0) As TJetPack
        Dim driver As Ped = Nothing
        'try to create the driver from the model, otherwise convert a random ped into the driver
        If sModel <> "" Then driver = World.CreatePed(sModel, SomeNativeCalls.getCreationPos(15.0))

        If Not Exists(driver) Then
            ' A requested model that failed to spawn gives Nothing rather than taking over a
            ' random ped.
            If sModel <> "" Then Return Nothing

            For Each p As Ped In World.GetAllPeds
                If Exists(p) AndAlso p <> Player.Character AndAlso p.Health > 0 AndAlso Not p.isRequiredForMission AndAlso Not p.isSittingInVehicle AndAlso p.CurrentRoom = Player.Character.CurrentRoom AndAlso Not p.isOnScreen AndAlso p.Gender = Gender.Male Then
                    driver = p
                    'check that it's not already a jetpackpilot
                    For Each j As TJetPack In jetpackList
                        ' This ped already pilots a jetpack, so the outer loop goes on to the next
                        ' candidate.
                        If j.driver = p Then
                            driver = Nothing
                            Exit For
                        End If
                    Next
                    If Exists(driver) Then Exit For
                End If
            Next
        End If

        If Exists(driver) Then
            driver.Task.ClearAllImmediately()


            Dim j As New TJetPack(driver)
            j.attachJetPack(driver)
            j.turnEngineOn()

            j.driverBlip = driver.AttachBlip()
            If Exists(j.driverBlip) Then
                j.driverBlip.Name = "Jetpack pilot"
                j.driverBlip.Scale = 0.7
                j.driverBlip.Display = BlipDisplay.ArrowAndMap
                j.driverBlip.Color = BlipColor.Green
            End If


            ' Z is zeroed after normalizing, so the horizontal offset shrinks with height
            ' difference: a direction of (0.6, 0, 0.8) becomes (0.6, 0, 0), and 50 times that is
            ' only 30 units.
            Dim normalDirection As Vector3 = Vector3.Normalize(driver.Position - Game.CurrentCamera.Position)
            normalDirection.Z = 0

            ' The pilot is placed 15 units above the nearest ground under that point.
            driver.Position = World.GetGroundPosition(Game.CurrentCamera.Position + (normalDirection * dist), GroundType.Closest) + (Vector3.WorldUp * 15)
            driver.Armor = 250
            driver.MaxHealth = 1000
            driver.Health = 1000


            Return j
        End If
        Return Nothing
    End Function

    Private Sub clearObject(s As String)
        ' Each matching object is detached, released and moved near the world origin. A failure on
        ' one object is swallowed so the loop still reaches the rest.
        For Each o As GTA.Object In World.GetAllObjects(s)
            Try
                If Exists(o) Then
                    o.Detach()
                    o.NoLongerNeeded()
                    o.Position = Vector3.Zero.Around(10.0)

                End If
            Catch
            End Try
        Next
    End Sub

    Private Sub deactivateCam()
        If Exists(camAux) AndAlso camAux.isActive Then
            camAux.Deactivate()


            ' The aux camera's heading is converted to radians and passed to the game camera, so
            ' the view keeps its direction after the switch.
            [Function].Call("SET_GAME_CAM_HEADING", Helper.DegreeToRadian(camAux.Heading))
        End If

    End Sub

    Private Sub waitForModMenuResponse()
        Try
            ' A malformed sGUI makes the Guid constructor throw, and the catch below reports it.
            GUID = New System.Guid(sGUI)
            Dim t As DateTime = Now
            ' The add request is re-sent every 100 ms for about one second, or until modMenuAdded
            ' sets bAddedToModsList.
            While Not bAddedToModsList AndAlso (Now.Subtract(t)).TotalMilliseconds < 1000
                SendScriptCommand("54934b85-ffff-ffff-ffff-1051db2f6b29", "add", GUID.ToString, scriptDisplayName, "")
                Wait(100)
            End While
        Catch ex As Exception
            SomeNativeCalls.debugMsg(myNative.getScriptName() & " error adding menu item: " & ex.Message, 5000, True, True, "")

        End Try
    End Sub


    Private Sub modMenuAdded(sender As Script, Parameter As ObjectCollection)
        ' This reply from the mods list ends the retry loop in waitForModMenuResponse.
        bAddedToModsList = True
    End Sub


    Private Sub showMenu()
        mMenu.Show()
    End Sub

    Private Sub mainMenuShow(sender As Script, Parameter As ObjectCollection)

        showMenu()
    End Sub

    Private Sub mainMenuClose(sender As Script, Parameter As ObjectCollection)
        mMenu.Hide()
    End Sub

    Public Shared Sub msg(smsg As String, Optional time As Integer = 3000)
        DisplayMessage.Display(smsg, time)
    End Sub


    Private Sub msgEx(smsg As String, Optional time As Integer = 3000)
        ' Prints the text at once through a native call instead of going through DisplayMessage as
        ' msg does.
        [Function].Call("PRINT_STRING_WITH_LITERAL_STRING_NOW", "STRING", smsg, time, 1)
    End Sub

    Private Sub timer100msTick()
        ' Callers may call this every frame; the body runs only after more than 100 ms, so
        ' msCounter goes up 100 per run.
        If Now.Subtract(timer100ms).TotalMilliseconds > 100 Then
            timer100ms = Now


            msCounter = msCounter + 100

            groundPos = SomeNativeCalls.getGroundPos(Player.Character.Position, False)
            ' Leg IK is blocked while the player is more than 0.95 units above the ground below.
            preventLegIK = (Player.Character.Position.Z - groundPos.Z > 0.95)


            scriptPaused = Not Player.CanControlCharacter

            ' With steps of 100 and a reset at 1000, this fires at 500 and at 1000, so
            ' missionSubTick runs twice a second.
            If msCounter Mod 500 = 0 Then
                missionSubTick()
            End If
            If Exists(playerJetPack) AndAlso Game.isGameKeyPressed(GTA.GameKey.Cover) Then playerJetPack.reloadWeapon()

            If msCounter >= 1000 Then
                msCounter = 0

                ' A ragdolled player who was alive and has moved slower than 1 unit per second for
                ' over 1.5 s is stood up again. Any other state ends this check.
                If checkPlayerRagdoll Then
                    If Player.Character.isRagdoll AndAlso playerWasAlive Then

                        If Player.Character.Velocity.Length < 1.0 Then
                            If Now.Subtract(timerCheckPlayerRagdollStopped).TotalMilliseconds > 1500 Then
                                Player.Character.isRagdoll = False
                            End If
                        Else
                            timerCheckPlayerRagdollStopped = Now
                        End If
                    Else
                        checkPlayerRagdoll = False
                    End If


                End If

                ' While the player's jetpack engine is off, the list of peds within 50 units is
                ' rebuilt each second.
                If Exists(playerJetPack) AndAlso Not playerJetPack.bEngineOn Then
                    pedsAroundJBase.Clear()
                    For Each p As Ped In World.GetPeds(Player.Character.Position, 50.0)
                        If Exists(p) Then pedsAroundJBase.Add(p)
                    Next
                End If

                createCopsInJetpacksTick()

                Dim time As Integer = [Function].Call(Of Integer)("GET_TIME_SINCE_LAST_ARREST")

                ' GET_TIME_SINCE_LAST_ARREST between 1 and 3 seconds counts as a fresh arrest. The
                ' mission is failed and every jetpack is deleted, walking backwards so removals do
                ' not shift the unvisited entries. With a once-a-second check this can run twice
                ' for one arrest.
                If time < 3000 AndAlso time > 1000 Then
                    missionFinish(False, 0)
                    For i = jetpackList.Count - 1 To 0 Step -1
                        jetpackList(i).delete()
                    Next
                    jetpackList.Clear()
                    playerJetPack = Nothing
                End If


            End If

        End If
    End Sub

    Private Sub createCopsInJetpacksTick()
        ' Cops are spawned only while the player has a jetpack or a mission is running.
        If haveJetpack OrElse missionInProgress Then
            For i = copsInJetPacksList.Count - 1 To 0 Step -1
                Try
                    ' Dead or vanished cops are removed. The check sits in a Try so that an error
                    ' while reading a stale ped also removes it.
                    If Not Exists(copsInJetPacksList(i)) OrElse copsInJetPacksList(i).Health < 0 Then
                        Throw New Exception("gone")
                    End If
                Catch ex As Exception
                    copsInJetPacksList.RemoveAt(i)

                End Try
            Next

            Dim wl As Short = myNative.getWantedLevel
            ' New cops need three things: more than timeCreateCopsAgain seconds since the last
            ' reset, a wanted level of at least starsToSendJetpackCops, and fewer than 3 live
            ' cops.
            If Now.Subtract(timeSinceLastCopInJetpackCreation).TotalSeconds > timeCreateCopsAgain AndAlso wl >= starsToSendJetpackCops AndAlso copsInJetPacksList.Count < 3 Then
                Dim n As Short = TRandom.Next(1, 3)
                For i As Short = 1 To n
                    Dim j As TJetPack = createEnemy("m_y_swat", 65.0)
                    If Exists(j) AndAlso j.bReady Then
                        j.bDontAttackCops = True
                        If Exists(j.driver) Then
                            j.driver.Weapons.RemoveAll

                            If TRandom.NextDouble < 0.5 Then
                                j.driver.Weapons.AssaultRifle_M4.Ammo = 1000
                                j.driver.Weapons.AssaultRifle_M4.Select()
                            Else
                                j.driver.Weapons.MP5.Ammo = 1000
                                j.driver.Weapons.MP5.Select()
                            End If

                            copsInJetPacksList.Add(j.driver)

                            ' Stops the batch once three cops are tracked.
                            If copsInJetPacksList.Count > 2 Then Exit For
                        End If

                    End If
                Next
                timeSinceLastCopInJetpackCreation = Now
            End If

            ' The timer keeps resetting while cops are alive or the wanted level is too low. The
            ' delay therefore counts from when both conditions clear.
            If copsInJetPacksList.Count > 0 OrElse wl < starsToSendJetpackCops Then
                timeSinceLastCopInJetpackCreation = Now

            End If
        End If
    End Sub

    Private Sub keyDown(sender As Object, e As GTA.KeyEventArgs)
        If Not bModOK OrElse Not bModLoaded Then Return

        ' Sends real key events through the same path as synthetic ones, so other code can drive
        ' the menu by calling fakeKeyDown.
        fakeKeyDown(e.Key)

    End Sub

    Private Sub fakeKeyDown(key As Windows.Forms.Keys)
        If Not bModOK OrElse Not bModLoaded Then Return


        ' The equip and engine hotkeys work whether or not the menu is open.
        If key = hkEquipJetpack Then
            createjetpack(False)
        End If


        If key = hkToggleJetpackEngineOnOff Then
            toggleEngine()
        End If

        If mMenu.bMenuON Then
            ' mMenu.keydown returns True when an item is activated; the item's name picks the
            ' action.
            If mMenu.keydown(key) Then
                If mMenu.actualItem.name = "close" Then
                    mMenu.Hide()

                ElseIf mMenu.actualItem.name = "clearOtherJetpacks" Then
                    clearOtherJetpacks()
                ElseIf mMenu.actualItem.name = "createBodyGuard" Then
                    createBodyGuard()
                ElseIf mMenu.actualItem.name = "createEnemy" Then
                    createEnemy("", 50.0)
                ElseIf mMenu.actualItem.name = "createKiller" Then
                    createKiller()
                ElseIf mMenu.actualItem.name = "createjetpack" Then
                    createjetpack(False)
                ElseIf mMenu.actualItem.name = "ejectJetpack" Then
                    ejectJetpack(False)
                ElseIf mMenu.actualItem.name = "toggleEngine" Then
                    toggleEngine()

                End If
            Else
                ' Keys the menu did not treat as activation close it (Back) or adjust the selected
                ' value item.
                If key = Keys.Back Then
                    mMenu.Hide()

                ElseIf mMenu.actualItem.name = "starsToSendJetpackCops" Then


                    ' Left and Right step the star threshold within 0 to 6 and refresh the item's
                    ' shown text.
                    If key = Keys.Left Then
                        starsToSendJetpackCops = starsToSendJetpackCops - 1
                        If (starsToSendJetpackCops <= 0) Then
                            starsToSendJetpackCops = 0
                        End If
                        mMenu.actualItem.descriptionAdd = getStarsToSendJetpackCops()
                    ElseIf key = Keys.Right Then
                        starsToSendJetpackCops = starsToSendJetpackCops + 1
                        If (starsToSendJetpackCops > 6) Then
                            starsToSendJetpackCops = 6
                        End If
                        mMenu.actualItem.descriptionAdd = getStarsToSendJetpackCops()
                    End If

                End If
            End If
        End If
    End Sub

    Private Function getStarsToSendJetpackCops() As String
        If starsToSendJetpackCops <= 0 Then Return "Disabled"
        ' The number is returned through VB's implicit conversion to String, for example 3 gives
        ' "3".
        Return starsToSendJetpackCops
    End Function
    Private Sub keyUp(sender As Object, e As GTA.KeyEventArgs)
        If Not bModOK OrElse Not bModLoaded Then Return
    End Sub


    Private Sub playerGunTick()


        ' playerJetPack is used below without an Exists check, so it must be set before this runs.
        Dim actualGun As GTA.value.Weapon = Player.Character.Weapons.Current

        ' A changed weapon plays the weapon_change animation once and flags it on the player's
        ' jetpack.
        If actualGun <> lastPlayerGun Then
            myNative.securePlayAnim(Player.Character, asMain, "weapon_change", 8, AnimationFlags.Unknown01, 500)
            playerJetPack.bPlayingWeaponChange = True
        End If
        lastPlayerGun = actualGun
    End Sub

End Class
