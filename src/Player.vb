' Runs the controlled ped's per-frame behaviour and rebuilds trains it touches. tick records the
' ped's speed and runs the particle and game handlers in a fixed order. It clears impact and
' applied-force bookkeeping on a tick-counter schedule or while the ped ragdolls, and may call
' toggleFlight when the ped falls with no map below. State is shared with the rest of the partial
' class through fields such as attackDir, bFlying, bSlowMo and sprintStep, and through
' iTickCounter. attachTrain deletes the given train and every other nearby train, recreates each
' with the same model, position, heading, velocity and colours, reseats and kills their occupants,
' and records each new handle.
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports System.Drawing

Partial Public Class Superman
    Inherits Script

    Partial Private Class Player

#Region "Globals"

        ''' <summary>
        ''' The ped that tick reads and changes, and the centre of every nearby-entity search in
        ''' attachTrain.
        ''' </summary>
        Public user As Ped

        'General
        Private attachedProps As List(Of Prop)
        ''' <summary>
        ''' Handles of trains already handled by attachTrain; a train found here is returned
        ''' untouched, and each recreated train is added so it is not rebuilt again.
        ''' </summary>
        Private attachedPropsHandle As List(Of Integer)
        ''' <summary>
        ''' Subtracted from the ped's position to set where the downward flight raycast in tick
        ''' starts.
        ''' </summary>
        Public attackDir As Vector3

        'Impacts
        Private impactStringHandles As List(Of Integer)
        ''' <summary>
        ''' Emptied every 100 ticks, so any record kept here lasts at most 100 ticks.
        ''' </summary>
        Private trainsWrecked As List(Of Entity)
        ''' <summary>
        ''' bSlowMo is set back to False at the end of every tick, so a True value lasts only until
        ''' that frame's tick ends.
        ''' </summary>
        Public bSlowMo, bFlying As Boolean
        Private appliedForceStringHandles As List(Of Integer)
        ''' <summary>
        ''' Length of the ped's velocity vector, refreshed at the start of every tick.
        ''' </summary>
        Private lastSpeed As Double
        ''' <summary>
        ''' Shared, so every Player instance reads the same list, which handleTranformation ticks
        ''' each frame.
        ''' </summary>
        Private Shared listeners As List(Of TrainListener)
        ''' <summary>
        ''' The automatic flight check in tick only runs while this equals -1.
        ''' </summary>
        Public sprintStep As Short

#End Region

        ''' <summary>
        ''' Called once per frame; the handler order below is the order effects are applied within a
        ''' frame.
        ''' </summary>
        Public Sub tick()

            ' ==== Factors ====
            lastSpeed = user.Velocity.Length

            ' Runs before the periodic unload so particles are checked every frame, including
            ' unload frames.
            checkParticles()

            'unload resources
            If iTickCounter Mod 500 = 0 Then

                ' Runs when iTickCounter is a multiple of 500. Impacts are reset only if no attack is in
                ' progress.
                clearNearbyResources()

                ' Impacts are kept while an attack is running so an attack is not cut short. For
                ' example, at tick 1000, 1000 Mod 500 = 0, so resources are cleared, and 1000 Mod
                ' 100 = 0, so trainsWrecked is emptied later in the same tick.
                If Not attackInProgress() Then
                    If 0 < impactStringHandles.Count Then
                        resetImpacts()
                    End If
                End If
            End If

            'Particles
            '---------------------------------
            handleStringBloodParticles()
            handleStringMarkParticles()
            handleStringStunParticles()
            '_________________________________

            'Game
            '---------------------------------
            handleClothes()
            handlePeekTrigger()
            handlePunchTrigger()
            handleFlightInvincibility()
            handleAttachedEntities()
            handleExplosionVisibility()
            handleAttackingAirVehicles()
            handleCinematicEffects()
            handleDestructiveAirVehicles()
            handleDestructiveVehicles()
            handleDamageAvulsion()
            handleDamageBlend()
            handleWaterAnimation()
            handleTranformation()
            '_________________________________

            If user.IsRagdoll Then

                'handle Impact
                If impactStringHandles.Count > 0 Then resetImpacts()
                ' While the ped is ragdolled, any stored impact or applied-force handles are
                ' dropped on each frame rather than on the 500-tick schedule.
                If appliedForceStringHandles.Count > 0 Then resetAppliedForces()

                'handle entities
                handleWreckage()
                handlePursuitLogic()

            End If

            'handle Animations

            If Not (bFlying OrElse Not user.Velocity.Z < -1 OrElse Not sprintStep = -1) AndAlso
                Not attackInProgress() AndAlso
                Not bouncing() AndAlso
                Not sprinting() AndAlso
                user.IsRagdoll = False Then

                ' Reached only when not flying, falling faster than 1 unit per second (Velocity.Z
                ' below -1), sprintStep is -1, and the ped is not attacking, bouncing, sprinting
                ' or ragdolled. For example, Z = -3, bFlying False and sprintStep -1 pass the
                ' first clause. The ray runs 5 units straight down against map geometry only,
                ' ignoring the ped, and flight is toggled when it hits nothing.
                Dim res = World.Raycast(user.Position - attackDir, user.Position - attackDir + (Vector3.WorldDown * 5), IntersectOptions.Map, user)
                If Not res.DitHitAnything Then toggleFlight()

            End If

            ' trainsWrecked is emptied whenever iTickCounter is a multiple of 100.
            If iTickCounter Mod 100 = 0 Then
                trainsWrecked.Clear()
            End If

            ' Each native is called with the ped and False on every tick, so the state it sets is
            ' reapplied each frame rather than set once.
            Native.Function.Call(CType(&H6373D1349925A70EUL, Hash), user, False)
            Native.Function.Call(CType(&HEB0585D15254740UL, Hash), user, False)
            Native.Function.Call(CType(&HBAF20C5432058024UL, Hash), user, False)
            Native.Function.Call(CType(&HF833DDBA3B104D43UL, Hash), user, False)
            Native.Function.Call(CType(&H6C3B4D6D13B4C841UL, Hash), user, False)
            Native.Function.Call(CType(&H73518ECE2485412BUL, Hash), user, False)
            Native.Function.Call(CType(&HF2B7106D37947CE0UL, Hash), user, False)
            Native.Function.Call(CType(&HC11C18092C5530DCUL, Hash), user, False)

            ' Attached props are hidden again every frame; the Try keeps one failing prop from
            ' stopping the loop over the rest.
            For Each p As Prop In attachedProps
                Try
                    If Exists(p) Then
                        p.IsVisible = False
                        Native.Function.Call(CType(&HB8FEAEEBCC127425UL, Hash), p)
                    End If
                Catch

                End Try
            Next

            ' Cleared last so slow motion must be requested again during each frame's tick.
            bSlowMo = False

        End Sub

        ''' <summary>
        ''' Only vehicles whose model is a train reach attachTrain; everything else is ignored.
        ''' </summary>
        Private Sub handleAttachedEntities(ent As Entity)

            If isVehicle(ent) AndAlso ent.Model.IsTrain Then attachTrain(ent)

        End Sub

        Private Sub handleTranformation()

            ' Walks from the last index down, so if a listener removes itself during its tick, the
            ' lower indices still to be visited do not shift. Exceptions are swallowed per
            ' listener, so one failure does not stop the others.
            For m As Integer = listeners.Count - 1 To 0 Step -1

                Try
                    listeners(m).tick()
                Catch

                End Try

            Next m

        End Sub

        ''' <summary>
        ''' Returns the recreated train when creation succeeds. If an exception is thrown before the
        ''' given train is replaced, the original reference is returned.
        ''' </summary>
        Private Function attachTrain(train As Vehicle) As Vehicle

            Dim lastLivery As Integer, lastPrimary, lastSecondary As VehicleColor
            Dim lastCustomPrimary, lastCustomSecondary As Color
            Dim lastHeading As Double
            Dim lastModel As Model
            Dim lastCoord As Vector3
            Dim lastVelocity As Vector3
            Try

                'only trains
                If Not Native.Function.Call(Of Boolean)(Hash.IS_THIS_MODEL_A_TRAIN, train.Model.Hash) Then Return train

                ' Stops the same train from being rebuilt twice; the handle is recorded before any
                ' deletion happens.
                If attachedPropsHandle.Contains(train.Handle) Then Return train
                attachedPropsHandle.Add(train.Handle)

                playSoundFromEntity(-1, "EXILE_3_LAND_ON_TRAIN_MASTER", train)
                playSoundFromEntity(-1, "CAR_DROP_WRAP", train)
                playSoundFromEntity(-1, "CRASH", train, "PAPARAZZO_03A")

                ' Parallel lists: the seat at each index belongs to the ped at the same index in
                ' pedList.
                Dim pedList As New List(Of Ped)
                Dim seatList As New List(Of VehicleSeat)
                ' Searches within 100 units of the user, not of the train, and skips the train
                ' passed in, which is handled separately below.
                For Each vehicle In World.GetNearbyVehicles(user, 100)
                    Try
                        If Exists(vehicle) AndAlso
                            Native.Function.Call(Of Boolean)(Hash.IS_THIS_MODEL_A_TRAIN, vehicle.Model.Hash) AndAlso
                            vehicle.Handle <> train.Handle Then
                            'store old information
                            lastCoord = vehicle.Position
                            lastHeading = vehicle.Heading
                            lastModel = vehicle.Model
                            lastVelocity = vehicle.Velocity
                            lastLivery = vehicle.Livery
                            lastPrimary = vehicle.PrimaryColor
                            lastSecondary = vehicle.SecondaryColor
                            lastCustomPrimary = vehicle.CustomPrimaryColor
                            lastCustomSecondary = vehicle.CustomSecondaryColor
                            ' Reset for each vehicle so occupants of one train are never put into
                            ' another.
                            pedList.Clear()
                            seatList.Clear()
                            For Each ped As Ped In World.GetNearbyPeds(user, 100)
                                Try

                                    If Exists(ped) AndAlso
                                        Exists(ped.CurrentVehicle) AndAlso
                                        ped.CurrentVehicle.Handle = vehicle.Handle Then
                                        seatList.Add(getPedSeat(ped))
                                        pedList.Add(ped)
                                        ' Occupants are stopped, frozen, hidden and moved 5 units
                                        ' down before their vehicle is deleted, then restored once
                                        ' the new one exists.
                                        ped.Task.ClearAllImmediately()
                                        ped.FreezePosition = True
                                        ped.IsVisible = False
                                        ped.Position += Vector3.WorldDown * 5
                                    End If
                                Catch

                                End Try
                            Next
                            vehicle.Detach()
                            vehicle.Delete()

                            Dim newTrain As Vehicle = World.CreateVehicle(lastModel, lastCoord, lastHeading)
                            ' Yields one frame before checking that the new vehicle exists.
                            Script.Wait(0)
                            If Exists(newTrain) Then
                                'grab livery information
                                newTrain.Livery = lastLivery
                                newTrain.PrimaryColor = lastPrimary
                                newTrain.SecondaryColor = lastSecondary
                                newTrain.CustomPrimaryColor = lastCustomPrimary
                                newTrain.CustomSecondaryColor = lastCustomSecondary

                                For Each p As Ped In pedList
                                    Try
                                        If Exists(p) Then
                                            p.FreezePosition = False
                                            p.IsVisible = True
                                            ' Each ped goes back into the seat it held in the old
                                            ' vehicle and is then killed.
                                            Native.Function.Call(Hash.SET_PED_INTO_VEHICLE, p, newTrain, CInt(seatList(pedList.IndexOf(p))))
                                            p.Kill()
                                        End If
                                    Catch

                                    End Try
                                Next
                                ' Velocity is restored after the small downward force, so the new
                                ' train keeps the speed the old one had.
                                newTrain.ApplyForce(Vector3.WorldDown)
                                newTrain.Velocity = lastVelocity
                                playSoundFromEntity(-1, "Crate_Land", newTrain, "FBI_05_SOUNDS")
                                playSoundFromEntity(-1, "CAR_DROP_WRAP", newTrain)
                                playSoundFromEntity(-1, "CRASH", newTrain, "PAPARAZZO_03A")
                                attachedPropsHandle.Add(newTrain.Handle)
                                Dim listener As New TrainListener(newTrain)

                            End If
                        End If
                    Catch listen As Exception
                    End Try
                Next

                'standalone items

                'store old information
                lastModel = train.Model
                ' The same save, delete and recreate sequence as above, now applied to the train
                ' passed in.
                lastCoord = train.Position
                lastHeading = train.Heading
                lastVelocity = train.Velocity
                lastLivery = train.Livery
                lastLivery = train.Livery
                lastPrimary = train.PrimaryColor
                lastSecondary = train.SecondaryColor
                lastCustomPrimary = train.CustomPrimaryColor
                lastCustomSecondary = train.CustomSecondaryColor
                pedList.Clear()
                seatList.Clear()
                For Each ped As Ped In World.GetNearbyPeds(user, 100)
                    Try

                        If Exists(ped) AndAlso
                                          Exists(ped.CurrentVehicle) AndAlso
                                          ped.CurrentVehicle.Handle = train.Handle Then

                            seatList.Add(getPedSeat(ped))
                            pedList.Add(ped)
                            ped.Task.ClearAllImmediately()
                            ped.FreezePosition = True
                            ped.IsVisible = False
                            ped.Position += Vector3.WorldDown * 5

                        End If

                    Catch

                    End Try
                Next

                train.Detach()
                train.Delete()

                ' Called with no arguments just before the replacement train is created.
                Native.Function.Call(CType(&H736A718577F39C7DUL, Hash))
                ' Reassigns the parameter, so the final Return gives back the new vehicle rather
                ' than the deleted one.
                train = World.CreateVehicle(lastModel, lastCoord, lastHeading)
                ' Waits 10 ms here, not a single frame, before the new train is checked.
                Script.Wait(10)
                If Exists(train) Then

                    'grab livery information
                    train.Livery = lastLivery
                    train.PrimaryColor = lastPrimary
                    train.SecondaryColor = lastSecondary
                    train.CustomPrimaryColor = lastCustomPrimary
                    train.CustomSecondaryColor = lastCustomSecondary

                    For Each p As Ped In pedList
                        Try
                            If Exists(p) Then
                                p.FreezePosition = False
                                p.IsVisible = True
                                Native.Function.Call(Hash.SET_PED_INTO_VEHICLE, p, train, CInt(seatList(pedList.IndexOf(p))))
                                p.Kill()
                            End If
                        Catch

                        End Try
                    Next
                    train.ApplyForce(Vector3.WorldDown)
                    train.Velocity = lastVelocity
                    attachedPropsHandle.Add(train.Handle)
                    Dim listener As New TrainListener(train)

                End If

                ' The same native is called with False, one frame passes, and then it is called
                ' with True.
                Native.Function.Call(CType(&H80D9F74197EA47D9UL, Hash), False)
                Script.Wait(0)
                Native.Function.Call(CType(&H80D9F74197EA47D9UL, Hash), True)

            Catch err As Exception

            End Try

            ' Any exception above is swallowed, so callers always get a reference back, but it may
            ' point to a train that no longer exists.
            Return train

        End Function

    End Class

End Class
