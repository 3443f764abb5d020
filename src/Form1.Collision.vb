Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "CollDets"
    ''' <summary>
    ''' Returns True if any of the four cells under the 16-pixel player box holds a character in
    ''' Mask. The box runs from X to X+15, so with 20-pixel cells it covers one or two columns. For
    ''' X=37 those are 37\20=1 and 52\20=2; for X=44 both are 2.
    ''' </summary>
    Private Function GenCollDet(ByVal Mask As String, ByVal X As Integer, ByVal Y As Integer) As Boolean

        ' Description:
        '       This function modulates the X and Y variables given to it into cell location,
        '       then it takes the pixel location of that cell on Font1.bmp and compares
        '       with characters that are specified in Mask. It returns true if there are any
        '       matches, false otherwise. The map used by this function is stored in the
        '       variable "Map". This function is designed to be modular for use with any
        '       collision detection function.

        ' Get the cells that x and y are pointing to
        Dim IdealX As Integer = X \ TLSZ
        Dim IdealY As Integer = Y \ TLSZ

        ' Calculate the average cell location of the Destination.
        Dim IdealDesX As Integer = (X + 15) \ TLSZ
        Dim IdealDesY As Integer = (Y + 15) \ TLSZ

        ' Mask for the source and destination charachters
        Dim SrcBW_Dim(3) As Char


        ' Corner order is top-left, top-right, bottom-left, bottom-right, and the direction checks
        ' rely on it. Each map entry is a String, so only its first character lands in the Char
        ' slot. X+15 and Y+15 must still fall inside the map bounds, or the lookup throws.
        SrcBW_Dim(0) = Map(IdealX, IdealY, MapID)
        SrcBW_Dim(1) = Map(IdealDesX, IdealY, MapID)
        SrcBW_Dim(2) = Map(IdealX, IdealDesY, MapID)
        SrcBW_Dim(3) = Map(IdealDesX, IdealDesY, MapID)

        ' Test it
        Return Mask.IndexOfAny(SrcBW_Dim) >= 0

    End Function

    ''' <summary>
    ''' Returns True when moving right hits a wall. The source test uses the left-hand corners 0 and
    ''' 2, and the destination test uses the right-hand corners 1 and 3.
    ''' </summary>
    Private Function RightCollDet(ByVal X As Integer, ByVal Y As Integer) As Boolean
        ' Description:
        '       This function takes in the pixel location of the source, then returns true
        '       if collision with a wall has been detected when moving right.

        ' Get the cells that x and y are pointing to
        Dim IdealX As Integer = X \ TLSZ
        Dim IdealY As Integer = Y \ TLSZ

        ' Calculate the average cell location of the Destination.
        Dim IdealDesX As Integer = (X + 15) \ TLSZ
        Dim IdealDesY As Integer = (Y + 15) \ TLSZ

        ' Mask for the source and destination charachters
        Dim SrcBW_Dim(3) As Char

        ' Return false by default, we haven't collided
        Dim CollDet_Dim As Boolean

        SrcBW_Dim(0) = Map(IdealX, IdealY, MapID)
        SrcBW_Dim(1) = Map(IdealDesX, IdealY, MapID)
        SrcBW_Dim(2) = Map(IdealX, IdealDesY, MapID)
        SrcBW_Dim(3) = Map(IdealDesX, IdealDesY, MapID)

        ' Test our source sections of the player if they may need a wall
        If SrcBRightWll.IndexOf(SrcBW_Dim(0)) >= 0 Then
            CollDet_Dim = True
        ElseIf SrcBRightWll.IndexOf(SrcBW_Dim(2)) >= 0 Then
            CollDet_Dim = True
        End If

        ' Test our destination sections of the player if they may need a wall
        If Y Mod 20 <= 4 Then
            If DesBRightWll.IndexOf(SrcBW_Dim(1)) >= 0 Then
                CollDet_Dim = True
            ElseIf DesBRightWll.IndexOf(SrcBW_Dim(3)) >= 0 Then
                CollDet_Dim = True
            End If
        Else
            If DesBRightUpCrnWll.IndexOf(SrcBW_Dim(1)) >= 0 Then
                CollDet_Dim = True
            ElseIf DesBRightDnCrnWll.IndexOf(SrcBW_Dim(3)) >= 0 Then
                CollDet_Dim = True
            End If
        End If

        ' This runs last and overrides every result above. When X Mod 20 is 0 to 4, the box lies
        ' inside a single column, so no collision is reported. Moving this above the tests would
        ' let them set True again.
        If X Mod 20 <= 4 Then
            CollDet_Dim = False
        End If

        Return CollDet_Dim

    End Function

    ''' <summary>
    ''' This mirrors RightCollDet. The source test uses the right-hand corners 1 and 3, and the
    ''' destination test uses the left-hand corners 0 and 2.
    ''' </summary>
    Private Function LeftCollDet(ByVal X As Integer, ByVal Y As Integer) As Boolean
        ' Description:
        '       This function takes in the pixel location of the source, then returns true
        '       if collision with a wall has been detected when moving left.

        ' Get the cells that x and y are pointing to
        Dim IdealX As Integer = X \ TLSZ
        Dim IdealY As Integer = Y \ TLSZ

        ' Calculate the average cell location of the Destination.
        Dim IdealDesX As Integer = (X + 15) \ TLSZ
        Dim IdealDesY As Integer = (Y + 15) \ TLSZ

        ' Mask for the source and destination charachters
        Dim SrcBW_Dim(3) As Char

        ' Return false by default, we haven't collided
        Dim CollDet_Dim As Boolean

        SrcBW_Dim(0) = Map(IdealX, IdealY, MapID)
        SrcBW_Dim(1) = Map(IdealDesX, IdealY, MapID)
        SrcBW_Dim(2) = Map(IdealX, IdealDesY, MapID)
        SrcBW_Dim(3) = Map(IdealDesX, IdealDesY, MapID)

        ' Test our source sections of the player if they may need a wall
        If SrcBLeftWll.IndexOf(SrcBW_Dim(1)) >= 0 Then
            CollDet_Dim = True
        ElseIf SrcBLeftWll.IndexOf(SrcBW_Dim(3)) >= 0 Then
            CollDet_Dim = True
        End If

        ' Test our destination sections of the player if they may need a wall
        If Y Mod 20 <= 4 Then
            If DesBLeftWll.IndexOf(SrcBW_Dim(0)) >= 0 Then
                CollDet_Dim = True
            ElseIf DesBLeftWll.IndexOf(SrcBW_Dim(2)) >= 0 Then
                CollDet_Dim = True
            End If
        Else
            If DesBLeftUpCrnWll.IndexOf(SrcBW_Dim(0)) >= 0 Then
                CollDet_Dim = True
            ElseIf DesBLeftDnCrnWll.IndexOf(SrcBW_Dim(2)) >= 0 Then
                CollDet_Dim = True
            End If
        End If

        ' This is the same final override as in RightCollDet, keyed on X.
        If X Mod 20 <= 4 Then
            CollDet_Dim = False
        End If

        Return CollDet_Dim

    End Function

    ''' <summary>
    ''' Here the axes swap roles. The source test uses the bottom corners 2 and 3, and the
    ''' destination test uses the top corners 0 and 1. X Mod 20 picks the plain or corner lists, and
    ''' Y Mod 20 clears the result.
    ''' </summary>
    Private Function UpCollDet(ByVal X As Integer, ByVal Y As Integer) As Boolean
        ' Description:
        '       This function takes in the pixel location of the source, then returns true
        '       if collision with a wall has been detected when moving up.

        ' Get the cells that x and y are pointing to
        Dim IdealX As Integer = X \ TLSZ
        Dim IdealY As Integer = Y \ TLSZ

        ' Calculate the average cell location of the Destination.
        Dim IdealDesX As Integer = (X + 15) \ TLSZ
        Dim IdealDesY As Integer = (Y + 15) \ TLSZ

        ' Mask for the source and destination charachters
        Dim SrcBW_Dim(3) As Char

        ' Return false by default, we haven't collided
        Dim CollDet_Dim As Boolean

        SrcBW_Dim(0) = Map(IdealX, IdealY, MapID)
        SrcBW_Dim(1) = Map(IdealDesX, IdealY, MapID)
        SrcBW_Dim(2) = Map(IdealX, IdealDesY, MapID)
        SrcBW_Dim(3) = Map(IdealDesX, IdealDesY, MapID)

        ' Test our source sections of the player if they may need a wall
        If SrcBUpWll.IndexOf(SrcBW_Dim(2)) >= 0 Then
            CollDet_Dim = True
        ElseIf SrcBUpWll.IndexOf(SrcBW_Dim(3)) >= 0 Then
            CollDet_Dim = True
        End If

        ' Test our destination sections of the player if they may need a wall
        If X Mod 20 <= 4 Then
            If DesBUpWll.IndexOf(SrcBW_Dim(0)) >= 0 Then
                CollDet_Dim = True
            ElseIf DesBUpWll.IndexOf(SrcBW_Dim(1)) >= 0 Then
                CollDet_Dim = True
            End If
        Else
            If DesBUpLfCrnWll.IndexOf(SrcBW_Dim(0)) >= 0 Then
                CollDet_Dim = True
            ElseIf DesBUpRtCrnWll.IndexOf(SrcBW_Dim(1)) >= 0 Then
                CollDet_Dim = True
            End If
        End If

        ' When Y Mod 20 is 0 to 4, the box lies inside a single row, so no collision is reported.
        ' This has to stay after the tests.
        If Y Mod 20 <= 4 Then
            CollDet_Dim = False
        End If

        Return CollDet_Dim

    End Function

    ''' <summary>
    ''' The source test uses the top corners 0 and 1, and the destination test uses the bottom
    ''' corners 2 and 3. X picks the lists, and Y clears the result, as in UpCollDet.
    ''' </summary>
    Private Function DownCollDet(ByVal X As Integer, ByVal Y As Integer) As Boolean
        ' Description:
        '       This function takes in the pixel location of the source, then returns true
        '       if collision with a wall has been detected when moving down.

        ' Get the cells that x and y are pointing to
        Dim IdealX As Integer = X \ TLSZ
        Dim IdealY As Integer = Y \ TLSZ

        ' Calculate the average cell location of the Destination.
        Dim IdealDesX As Integer = (X + 15) \ TLSZ
        Dim IdealDesY As Integer = (Y + 15) \ TLSZ

        ' Mask for the source and destination charachters
        Dim SrcBW_Dim(3) As Char

        ' Return false by default, we haven't collided
        Dim CollDet_Dim As Boolean

        SrcBW_Dim(0) = Map(IdealX, IdealY, MapID)
        SrcBW_Dim(1) = Map(IdealDesX, IdealY, MapID)
        SrcBW_Dim(2) = Map(IdealX, IdealDesY, MapID)
        SrcBW_Dim(3) = Map(IdealDesX, IdealDesY, MapID)

        ' Test our source sections of the player if they may need a wall
        If SrcBDownWll.IndexOf(SrcBW_Dim(0)) >= 0 Then
            CollDet_Dim = True
        ElseIf SrcBDownWll.IndexOf(SrcBW_Dim(1)) >= 0 Then
            CollDet_Dim = True
        End If

        ' Test our destination sections of the player if they may need a wall
        If X Mod 20 <= 4 Then
            If DesBDownWll.IndexOf(SrcBW_Dim(2)) >= 0 Then
                CollDet_Dim = True
            ElseIf DesBDownWll.IndexOf(SrcBW_Dim(3)) >= 0 Then
                CollDet_Dim = True
            End If
        Else
            If DesBDownLfCrnWll.IndexOf(SrcBW_Dim(2)) >= 0 Then
                CollDet_Dim = True
            ElseIf DesBDownRtCrnWll.IndexOf(SrcBW_Dim(3)) >= 0 Then
                CollDet_Dim = True
            End If
        End If

        ' This is the same final override as in UpCollDet, keyed on Y.
        If Y Mod 20 <= 4 Then
            CollDet_Dim = False
        End If

        Return CollDet_Dim

    End Function

#End Region

#Region "Key Handlers"

    ''' <summary>
    ''' Movement keys are the configurable key fields, checked in the order Left, Up, Right, Down.
    ''' One event sets at most one flag, and only in the Regular, Scroll or Death modes. Flags are
    ''' only set to True here.
    ''' </summary>
    Private Sub FormD_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) _
      Handles Me.KeyDown

        ' The first Escape press sets ExitCooldown to 60. A press while it is still above zero
        ' sets Running to False. Escape then also falls through to the movement checks below.
        If e.KeyCode = Keys.Escape Then
            ' Exit was pressed. If it was pressed again within the cooldown time, exit
            ' the loop, else start the cooldown time.
            If ExitCooldown > 0 Then
                Running = False
            Else
                ExitCooldown = 60
            End If
        End If

        ' Get if the display mode is regular.
        If Dispmode = DispModes.Regular OrElse _
          Dispmode = DispModes.Scroll OrElse _
          Dispmode = DispModes.Death Then

            ' Check to see what was pressed
            If e.KeyCode = LeftKey Then
                ' Left
                GoLeft = True
            ElseIf e.KeyCode = UpKey Then
                ' Up
                GoUp = True
            ElseIf e.KeyCode = RightKey Then
                ' Right
                GoRight = True
            ElseIf e.KeyCode = DownKey Then
                ' Down
                GoDown = True
            End If

        End If

    End Sub

#End Region

End Class
