' Restores a saved game from a text file with one value per line, reloads any maps flagged as
' changed, reads and writes the twelve key bindings, and supplies periodic wave functions.
' LoadGame reads values by position only: 22 scalar fields, 12 time splits, then 299 Map cells.
' After the file is fully read, it records the loaded positions as the save point. ReloadGame
' works from the MapDirty flags and clears each flag once that map has been reloaded. LoadControls
' and SaveControls share one fixed order of key names in ctrls.txt, so changing either one means
' changing the other.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region " Save and Load "

    ''' <summary>
    ''' The file carries no names or separators, so the meaning of each line comes only from its
    ''' position. One extra or missing line shifts every later value into the wrong field or makes a
    ''' Parse call throw. Fields are assigned as soon as they are read, so an exception partway
    ''' through leaves the earlier fields holding new values and the later ones holding old values.
    ''' The save point is not updated in that case.
    ''' </summary>
    Private Sub LoadGame(ByVal FN As String)
        ' A relative FN is resolved against the process's current directory, not the startup
        ' folder that the other methods here build their paths from.
        Dim SR As New System.IO.StreamReader(FN)
        Dim Str As String
        Dim I As Integer

        ' The first two lines are Self's coordinates and the next two are SGV's. Integer.Parse
        ' throws on an empty line, on a decimal such as "3.0", and on Nothing, which ReadLine
        ' returns at end of file.
        Str = SR.ReadLine()
        Self.X = Integer.Parse(Str)
        Str = SR.ReadLine()
        Self.Y = Integer.Parse(Str)
        Str = SR.ReadLine()
        SGV.X = Integer.Parse(Str)
        Str = SR.ReadLine()
        SGV.Y = Integer.Parse(Str)
        Str = SR.ReadLine()
        ' Boolean.Parse accepts only "True" or "False", ignoring case and surrounding spaces. Any
        ' other text, including "1" or "0", throws FormatException.
        HasRaft = Boolean.Parse(Str)
        Str = SR.ReadLine()
        RedKeys = Integer.Parse(Str)
        Str = SR.ReadLine()
        GreenKeys = Integer.Parse(Str)
        Str = SR.ReadLine()
        BlueKeys = Integer.Parse(Str)
        Str = SR.ReadLine()
        Passes = Integer.Parse(Str)
        Str = SR.ReadLine()
        HasJumpBoots = Boolean.Parse(Str)
        Str = SR.ReadLine()
        HasExtinguisher = Boolean.Parse(Str)
        Str = SR.ReadLine()
        HasShockWave = Boolean.Parse(Str)
        Str = SR.ReadLine()
        HasNapalm = Boolean.Parse(Str)
        Str = SR.ReadLine()
        HasFreezebeam = Boolean.Parse(Str)
        Str = SR.ReadLine()
        Wintertime = Boolean.Parse(Str)
        Str = SR.ReadLine()
        Springtime = Boolean.Parse(Str)
        Str = SR.ReadLine()
        Summertime = Boolean.Parse(Str)
        Str = SR.ReadLine()
        Autumntime = Boolean.Parse(Str)
        Str = SR.ReadLine()
        ' The four season flags above are read independently, so a file can set several of them,
        ' or none; nothing here forces exactly one.
        IconCount = Integer.Parse(Str)
        Str = SR.ReadLine()
        SFlagFlags = Integer.Parse(Str)
        Str = SR.ReadLine()
        Score = Integer.Parse(Str)
        Str = SR.ReadLine()
        ' Tick is the last scalar value. Once it is read, the reader has consumed 22 lines, and
        ' the time splits start at the file's 23rd line.
        Tick = Integer.Parse(Str)

        ' Reads 12 splits (indexes 0 to 11), so TimeSplits must already hold at least 12
        ' elements.
        For I = 0 To 11
            ' Each split is parsed the same way as the scalars, so a short file fails here with an
            ' exception rather than leaving zeros.
            Str = SR.ReadLine()
            TimeSplits(I) = Integer.Parse(Str)
        Next

        'MOD SECTION for savegame only
        Str = SR.ReadLine()
        ' The indices here reach 117 in the first position, 88 in the second and 104 in the third,
        ' so Map must already be dimensioned at least that large, or the assignment throws
        ' IndexOutOfRangeException.
        Map(83, 32, 0) = Str
        Str = SR.ReadLine()
        Map(81, 43, 0) = Str
        Str = SR.ReadLine()
        Map(62, 48, 0) = Str
        Str = SR.ReadLine()
        Map(74, 50, 0) = Str
        Str = SR.ReadLine()
        Map(71, 71, 0) = Str
        Str = SR.ReadLine()
        Map(54, 74, 0) = Str
        Str = SR.ReadLine()
        Map(73, 80, 0) = Str
        Str = SR.ReadLine()
        Map(44, 85, 0) = Str
        Str = SR.ReadLine()
        Map(55, 80, 1) = Str
        Str = SR.ReadLine()
        Map(52, 82, 1) = Str
        Str = SR.ReadLine()
        Map(58, 82, 1) = Str
        Str = SR.ReadLine()
        Map(11, 41, 2) = Str
        Str = SR.ReadLine()
        Map(17, 42, 2) = Str
        Str = SR.ReadLine()
        Map(52, 60, 2) = Str
        Str = SR.ReadLine()
        Map(105, 65, 3) = Str
        Str = SR.ReadLine()
        Map(10, 52, 4) = Str
        Str = SR.ReadLine()
        Map(106, 17, 5) = Str
        Str = SR.ReadLine()
        Map(105, 26, 5) = Str
        Str = SR.ReadLine()
        Map(89, 51, 5) = Str
        Str = SR.ReadLine()
        Map(91, 54, 5) = Str
        Str = SR.ReadLine()
        Map(97, 69, 5) = Str
        Str = SR.ReadLine()
        Map(115, 76, 5) = Str
        Str = SR.ReadLine()
        Map(78, 73, 7) = Str
        Str = SR.ReadLine()
        Map(25, 5, 8) = Str
        Str = SR.ReadLine()
        Map(46, 14, 8) = Str
        Str = SR.ReadLine()
        Map(100, 23, 8) = Str
        Str = SR.ReadLine()
        Map(79, 56, 8) = Str
        Str = SR.ReadLine()
        Map(64, 11, 10) = Str
        Str = SR.ReadLine()
        Map(71, 16, 10) = Str
        Str = SR.ReadLine()
        Map(97, 47, 10) = Str
        Str = SR.ReadLine()
        Map(102, 72, 10) = Str
        Str = SR.ReadLine()
        Map(78, 19, 11) = Str
        Str = SR.ReadLine()
        Map(67, 20, 11) = Str
        Str = SR.ReadLine()
        Map(74, 42, 11) = Str
        Str = SR.ReadLine()
        Map(91, 83, 14) = Str
        Str = SR.ReadLine()
        Map(114, 6, 15) = Str
        Str = SR.ReadLine()
        Map(27, 17, 16) = Str
        Str = SR.ReadLine()
        Map(100, 69, 16) = Str
        Str = SR.ReadLine()
        Map(55, 4, 17) = Str
        Str = SR.ReadLine()
        Map(67, 4, 17) = Str
        Str = SR.ReadLine()
        Map(79, 4, 17) = Str
        Str = SR.ReadLine()
        Map(42, 6, 17) = Str
        Str = SR.ReadLine()
        Map(52, 6, 17) = Str
        Str = SR.ReadLine()
        Map(33, 8, 17) = Str
        Str = SR.ReadLine()
        Map(87, 13, 17) = Str
        Str = SR.ReadLine()
        Map(48, 29, 18) = Str
        Str = SR.ReadLine()
        Map(12, 50, 18) = Str
        Str = SR.ReadLine()
        Map(66, 78, 18) = Str
        Str = SR.ReadLine()
        Map(15, 85, 18) = Str
        Str = SR.ReadLine()
        Map(51, 7, 19) = Str
        Str = SR.ReadLine()
        Map(12, 36, 19) = Str
        Str = SR.ReadLine()
        Map(87, 59, 19) = Str
        Str = SR.ReadLine()
        Map(50, 84, 19) = Str
        Str = SR.ReadLine()
        Map(1, 85, 19) = Str
        Str = SR.ReadLine()
        Map(2, 2, 21) = Str
        Str = SR.ReadLine()
        Map(117, 2, 21) = Str
        Str = SR.ReadLine()
        Map(3, 5, 21) = Str
        Str = SR.ReadLine()
        Map(115, 5, 21) = Str
        Str = SR.ReadLine()
        Map(4, 8, 21) = Str
        Str = SR.ReadLine()
        Map(74, 9, 21) = Str
        Str = SR.ReadLine()
        Map(50, 54, 21) = Str
        Str = SR.ReadLine()
        Map(116, 62, 21) = Str
        Str = SR.ReadLine()
        Map(115, 85, 21) = Str
        Str = SR.ReadLine()
        Map(113, 49, 22) = Str
        Str = SR.ReadLine()
        Map(1, 2, 23) = Str
        Str = SR.ReadLine()
        Map(32, 2, 23) = Str
        Str = SR.ReadLine()
        Map(12, 26, 23) = Str
        Str = SR.ReadLine()
        Map(58, 40, 23) = Str
        Str = SR.ReadLine()
        Map(34, 55, 23) = Str
        Str = SR.ReadLine()
        Map(14, 56, 24) = Str
        Str = SR.ReadLine()
        Map(35, 18, 25) = Str
        Str = SR.ReadLine()
        Map(23, 5, 26) = Str
        Str = SR.ReadLine()
        Map(113, 56, 28) = Str
        Str = SR.ReadLine()
        Map(106, 28, 30) = Str
        Str = SR.ReadLine()
        Map(107, 36, 30) = Str
        Str = SR.ReadLine()
        Map(108, 62, 30) = Str
        Str = SR.ReadLine()
        Map(12, 21, 31) = Str
        Str = SR.ReadLine()
        Map(106, 6, 32) = Str
        Str = SR.ReadLine()
        Map(15, 32, 32) = Str
        Str = SR.ReadLine()
        Map(70, 64, 32) = Str
        Str = SR.ReadLine()
        Map(68, 11, 33) = Str
        Str = SR.ReadLine()
        Map(17, 35, 33) = Str
        Str = SR.ReadLine()
        Map(58, 67, 33) = Str
        Str = SR.ReadLine()
        Map(23, 39, 34) = Str
        Str = SR.ReadLine()
        Map(71, 79, 34) = Str
        Str = SR.ReadLine()
        Map(30, 70, 36) = Str
        Str = SR.ReadLine()
        Map(36, 36, 37) = Str
        Str = SR.ReadLine()
        Map(83, 37, 37) = Str
        Str = SR.ReadLine()
        Map(46, 42, 37) = Str
        Str = SR.ReadLine()
        Map(79, 48, 37) = Str
        Str = SR.ReadLine()
        Map(71, 51, 38) = Str
        Str = SR.ReadLine()
        Map(71, 15, 39) = Str
        Str = SR.ReadLine()
        Map(20, 30, 40) = Str
        Str = SR.ReadLine()
        Map(108, 30, 40) = Str
        Str = SR.ReadLine()
        Map(112, 52, 40) = Str
        Str = SR.ReadLine()
        Map(37, 4, 43) = Str
        Str = SR.ReadLine()
        Map(115, 80, 43) = Str
        Str = SR.ReadLine()
        Map(115, 84, 43) = Str
        Str = SR.ReadLine()
        Map(24, 86, 44) = Str
        Str = SR.ReadLine()
        Map(1, 37, 45) = Str
        Str = SR.ReadLine()
        Map(88, 87, 45) = Str
        Str = SR.ReadLine()
        Map(19, 4, 46) = Str
        Str = SR.ReadLine()
        Map(37, 35, 46) = Str
        Str = SR.ReadLine()
        Map(8, 6, 47) = Str
        Str = SR.ReadLine()
        Map(87, 6, 47) = Str
        Str = SR.ReadLine()
        Map(48, 7, 47) = Str
        Str = SR.ReadLine()
        Map(49, 7, 47) = Str
        Str = SR.ReadLine()
        Map(104, 7, 47) = Str
        Str = SR.ReadLine()
        Map(117, 15, 47) = Str
        Str = SR.ReadLine()
        Map(22, 22, 47) = Str
        Str = SR.ReadLine()
        Map(26, 27, 47) = Str
        Str = SR.ReadLine()
        Map(81, 31, 47) = Str
        Str = SR.ReadLine()
        Map(31, 46, 48) = Str
        Str = SR.ReadLine()
        Map(86, 7, 49) = Str
        Str = SR.ReadLine()
        Map(44, 34, 50) = Str
        Str = SR.ReadLine()
        Map(40, 49, 51) = Str
        Str = SR.ReadLine()
        Map(43, 79, 51) = Str
        Str = SR.ReadLine()
        Map(70, 65, 54) = Str
        Str = SR.ReadLine()
        Map(50, 25, 55) = Str
        Str = SR.ReadLine()
        Map(36, 81, 56) = Str
        Str = SR.ReadLine()
        ' Five neighbouring cells in the same row, first index 38 through 42, are restored one
        ' line each, in ascending order.
        Map(38, 63, 58) = Str
        Str = SR.ReadLine()
        Map(39, 63, 58) = Str
        Str = SR.ReadLine()
        Map(40, 63, 58) = Str
        Str = SR.ReadLine()
        Map(41, 63, 58) = Str
        Str = SR.ReadLine()
        Map(42, 63, 58) = Str
        Str = SR.ReadLine()
        Map(65, 35, 59) = Str
        Str = SR.ReadLine()
        Map(30, 84, 59) = Str
        Str = SR.ReadLine()
        Map(73, 25, 61) = Str
        Str = SR.ReadLine()
        Map(22, 26, 61) = Str
        Str = SR.ReadLine()
        Map(59, 20, 62) = Str
        Str = SR.ReadLine()
        Map(84, 16, 63) = Str
        Str = SR.ReadLine()
        Map(82, 28, 63) = Str
        Str = SR.ReadLine()
        Map(22, 35, 63) = Str
        Str = SR.ReadLine()
        Map(44, 46, 64) = Str
        Str = SR.ReadLine()
        Map(116, 23, 65) = Str
        Str = SR.ReadLine()
        Map(105, 5, 66) = Str
        Str = SR.ReadLine()
        Map(75, 28, 66) = Str
        Str = SR.ReadLine()
        Map(75, 30, 66) = Str
        Str = SR.ReadLine()
        Map(72, 20, 67) = Str
        Str = SR.ReadLine()
        Map(36, 45, 67) = Str
        Str = SR.ReadLine()
        Map(46, 45, 67) = Str
        Str = SR.ReadLine()
        Map(33, 51, 67) = Str
        Str = SR.ReadLine()
        Map(73, 54, 67) = Str
        Str = SR.ReadLine()
        Map(109, 84, 67) = Str
        Str = SR.ReadLine()
        Map(63, 11, 68) = Str
        Str = SR.ReadLine()
        Map(45, 44, 68) = Str
        Str = SR.ReadLine()
        Map(74, 79, 68) = Str
        Str = SR.ReadLine()
        Map(44, 26, 69) = Str
        Str = SR.ReadLine()
        Map(109, 33, 69) = Str
        Str = SR.ReadLine()
        Map(47, 54, 69) = Str
        Str = SR.ReadLine()
        Map(106, 64, 69) = Str
        Str = SR.ReadLine()
        Map(13, 78, 69) = Str
        Str = SR.ReadLine()
        Map(63, 78, 69) = Str
        Str = SR.ReadLine()
        Map(48, 79, 69) = Str
        Str = SR.ReadLine()
        Map(30, 53, 70) = Str
        Str = SR.ReadLine()
        Map(101, 59, 71) = Str
        Str = SR.ReadLine()
        Map(63, 80, 71) = Str
        Str = SR.ReadLine()
        Map(88, 66, 72) = Str
        Str = SR.ReadLine()
        Map(67, 4, 73) = Str
        Str = SR.ReadLine()
        Map(85, 32, 73) = Str
        Str = SR.ReadLine()
        Map(51, 52, 73) = Str
        Str = SR.ReadLine()
        Map(99, 64, 73) = Str
        Str = SR.ReadLine()
        Map(44, 7, 74) = Str
        Str = SR.ReadLine()
        Map(56, 8, 74) = Str
        Str = SR.ReadLine()
        Map(84, 9, 74) = Str
        Str = SR.ReadLine()
        Map(66, 57, 74) = Str
        Str = SR.ReadLine()
        Map(4, 76, 74) = Str
        Str = SR.ReadLine()
        Map(55, 79, 74) = Str
        Str = SR.ReadLine()
        Map(94, 83, 74) = Str
        Str = SR.ReadLine()
        Map(68, 2, 75) = Str
        Str = SR.ReadLine()
        Map(93, 9, 76) = Str
        Str = SR.ReadLine()
        Map(107, 66, 76) = Str
        Str = SR.ReadLine()
        Map(114, 32, 77) = Str
        Str = SR.ReadLine()
        Map(5, 68, 77) = Str
        Str = SR.ReadLine()
        Map(15, 77, 77) = Str
        Str = SR.ReadLine()
        Map(17, 79, 77) = Str
        Str = SR.ReadLine()
        Map(93, 31, 78) = Str
        Str = SR.ReadLine()
        Map(102, 33, 78) = Str
        Str = SR.ReadLine()
        Map(31, 52, 78) = Str
        Str = SR.ReadLine()
        Map(8, 62, 78) = Str
        Str = SR.ReadLine()
        Map(8, 66, 78) = Str
        Str = SR.ReadLine()
        Map(8, 69, 78) = Str
        Str = SR.ReadLine()
        Map(67, 24, 79) = Str
        Str = SR.ReadLine()
        Map(63, 60, 79) = Str
        Str = SR.ReadLine()
        Map(48, 78, 79) = Str
        Str = SR.ReadLine()
        Map(46, 3, 80) = Str
        Str = SR.ReadLine()
        Map(116, 3, 80) = Str
        Str = SR.ReadLine()
        Map(100, 41, 80) = Str
        Str = SR.ReadLine()
        Map(100, 57, 80) = Str
        Str = SR.ReadLine()
        Map(92, 86, 80) = Str
        Str = SR.ReadLine()
        Map(106, 3, 81) = Str
        Str = SR.ReadLine()
        Map(84, 6, 81) = Str
        Str = SR.ReadLine()
        Map(10, 35, 81) = Str
        Str = SR.ReadLine()
        Map(64, 37, 81) = Str
        Str = SR.ReadLine()
        Map(63, 47, 81) = Str
        Str = SR.ReadLine()
        Map(5, 83, 81) = Str
        Str = SR.ReadLine()
        Map(71, 22, 82) = Str
        Str = SR.ReadLine()
        Map(112, 50, 82) = Str
        Str = SR.ReadLine()
        Map(111, 27, 83) = Str
        Str = SR.ReadLine()
        Map(44, 31, 83) = Str
        Str = SR.ReadLine()
        Map(29, 49, 83) = Str
        Str = SR.ReadLine()
        Map(54, 69, 83) = Str
        Str = SR.ReadLine()
        Map(97, 72, 83) = Str
        Str = SR.ReadLine()
        Map(7, 77, 83) = Str
        Str = SR.ReadLine()
        Map(22, 78, 83) = Str
        Str = SR.ReadLine()
        Map(56, 64, 84) = Str
        Str = SR.ReadLine()
        Map(86, 41, 85) = Str
        Str = SR.ReadLine()
        Map(79, 27, 87) = Str
        Str = SR.ReadLine()
        Map(91, 30, 87) = Str
        Str = SR.ReadLine()
        Map(42, 36, 87) = Str
        Str = SR.ReadLine()
        Map(44, 65, 90) = Str
        Str = SR.ReadLine()
        Map(65, 68, 90) = Str
        Str = SR.ReadLine()
        Map(74, 45, 91) = Str
        Str = SR.ReadLine()
        Map(77, 33, 92) = Str
        Str = SR.ReadLine()
        Map(54, 45, 92) = Str
        Str = SR.ReadLine()
        Map(79, 65, 92) = Str
        Str = SR.ReadLine()
        Map(71, 47, 93) = Str
        Str = SR.ReadLine()
        Map(61, 49, 93) = Str
        Str = SR.ReadLine()
        Map(92, 60, 93) = Str
        Str = SR.ReadLine()
        Map(1, 6, 95) = Str
        Str = SR.ReadLine()
        Map(12, 7, 95) = Str
        Str = SR.ReadLine()
        Map(101, 12, 95) = Str
        Str = SR.ReadLine()
        Map(49, 33, 95) = Str
        Str = SR.ReadLine()
        Map(89, 73, 95) = Str
        Str = SR.ReadLine()
        Map(90, 86, 95) = Str
        Str = SR.ReadLine()
        Map(29, 5, 96) = Str
        Str = SR.ReadLine()
        Map(72, 5, 96) = Str
        Str = SR.ReadLine()
        Map(105, 11, 96) = Str
        Str = SR.ReadLine()
        Map(103, 23, 96) = Str
        Str = SR.ReadLine()
        Map(15, 27, 96) = Str
        Str = SR.ReadLine()
        Map(45, 27, 96) = Str
        Str = SR.ReadLine()
        Map(4, 29, 96) = Str
        Str = SR.ReadLine()
        Map(80, 31, 96) = Str
        Str = SR.ReadLine()
        Map(58, 34, 96) = Str
        Str = SR.ReadLine()
        Map(20, 37, 96) = Str
        Str = SR.ReadLine()
        Map(91, 38, 96) = Str
        Str = SR.ReadLine()
        Map(18, 52, 96) = Str
        Str = SR.ReadLine()
        Map(97, 61, 96) = Str
        Str = SR.ReadLine()
        Map(14, 84, 96) = Str
        Str = SR.ReadLine()
        Map(96, 86, 96) = Str
        Str = SR.ReadLine()
        Map(55, 9, 97) = Str
        Str = SR.ReadLine()
        Map(36, 14, 97) = Str
        Str = SR.ReadLine()
        Map(22, 16, 97) = Str
        Str = SR.ReadLine()
        Map(90, 21, 97) = Str
        Str = SR.ReadLine()
        Map(66, 23, 97) = Str
        Str = SR.ReadLine()
        Map(44, 42, 97) = Str
        Str = SR.ReadLine()
        Map(97, 55, 97) = Str
        Str = SR.ReadLine()
        Map(43, 64, 97) = Str
        Str = SR.ReadLine()
        Map(86, 14, 98) = Str
        Str = SR.ReadLine()
        Map(6, 20, 98) = Str
        Str = SR.ReadLine()
        Map(25, 20, 98) = Str
        Str = SR.ReadLine()
        Map(94, 23, 98) = Str
        Str = SR.ReadLine()
        Map(33, 26, 98) = Str
        Str = SR.ReadLine()
        Map(32, 36, 98) = Str
        Str = SR.ReadLine()
        Map(42, 51, 98) = Str
        Str = SR.ReadLine()
        Map(115, 52, 98) = Str
        Str = SR.ReadLine()
        Map(86, 64, 98) = Str
        Str = SR.ReadLine()
        Map(4, 65, 98) = Str
        Str = SR.ReadLine()
        Map(86, 72, 98) = Str
        Str = SR.ReadLine()
        Map(39, 75, 98) = Str
        Str = SR.ReadLine()
        Map(56, 80, 98) = Str
        Str = SR.ReadLine()
        Map(108, 88, 98) = Str
        Str = SR.ReadLine()
        Map(14, 8, 99) = Str
        Str = SR.ReadLine()
        Map(66, 19, 99) = Str
        Str = SR.ReadLine()
        Map(102, 45, 99) = Str
        Str = SR.ReadLine()
        Map(114, 45, 99) = Str
        Str = SR.ReadLine()
        Map(9, 48, 99) = Str
        Str = SR.ReadLine()
        Map(2, 50, 99) = Str
        Str = SR.ReadLine()
        Map(31, 68, 99) = Str
        Str = SR.ReadLine()
        Map(46, 70, 99) = Str
        Str = SR.ReadLine()
        Map(18, 74, 99) = Str
        Str = SR.ReadLine()
        Map(14, 81, 99) = Str
        Str = SR.ReadLine()
        Map(24, 87, 99) = Str
        Str = SR.ReadLine()
        Map(43, 11, 100) = Str
        Str = SR.ReadLine()
        Map(85, 46, 100) = Str
        Str = SR.ReadLine()
        Map(60, 76, 100) = Str
        Str = SR.ReadLine()
        Map(47, 4, 101) = Str
        Str = SR.ReadLine()
        Map(5, 16, 101) = Str
        Str = SR.ReadLine()
        Map(72, 24, 101) = Str
        Str = SR.ReadLine()
        Map(60, 34, 101) = Str
        Str = SR.ReadLine()
        Map(5, 36, 101) = Str
        Str = SR.ReadLine()
        Map(70, 56, 101) = Str
        Str = SR.ReadLine()
        Map(90, 61, 101) = Str
        Str = SR.ReadLine()
        Map(97, 62, 101) = Str
        Str = SR.ReadLine()
        Map(84, 79, 101) = Str
        Str = SR.ReadLine()
        Map(46, 86, 101) = Str
        Str = SR.ReadLine()
        Map(14, 87, 101) = Str
        Str = SR.ReadLine()
        Map(69, 39, 102) = Str
        Str = SR.ReadLine()
        Map(97, 48, 102) = Str
        Str = SR.ReadLine()
        Map(115, 48, 102) = Str
        Str = SR.ReadLine()
        Map(55, 56, 102) = Str
        Str = SR.ReadLine()
        Map(75, 63, 102) = Str
        Str = SR.ReadLine()
        Map(115, 64, 102) = Str
        Str = SR.ReadLine()
        Map(109, 81, 102) = Str
        Str = SR.ReadLine()
        Map(77, 53, 103) = Str
        Str = SR.ReadLine()
        Map(99, 63, 104) = Str
        Str = SR.ReadLine()
        Map(100, 63, 104) = Str
        Str = SR.ReadLine()
        Map(42, 84, 104) = Str
        Str = SR.ReadLine()
        Map(52, 84, 104) = Str
        ' The reader is closed only after the last Map cell is read, so the save-point assignments
        ' below run only when the whole file parsed without an exception.
        SR.Close()
        ' Making the freshly loaded positions the save point means that a later return to the save
        ' point lands where this file placed Self and SGV, not where they were before the load.
        SavePointSelf = Self
        SavePointSGV = SGV
    End Sub

    ''' <summary>
    ''' The loop covers every index from 0 to MM inclusive, so MapDirty, OnRed, OnBlue and OnGreen
    ''' all need at least MM + 1 entries. Only maps whose flag is set are touched. Map R is reloaded
    ''' from files\R.qrl under the startup folder; for example, R = 5 gives
    ''' "&lt;startup&gt;\files\5.qrl".
    ''' </summary>
    Private Sub ReloadGame()
        Dim R As Integer

        For R = 0 To MM
            If MapDirty(R) Then
                ReloadMap(Application.StartupPath & "\files\" & R.ToString & ".qrl", R)
                ' Each reloaded map gets the same three values, 0, 1 and 2, in OnRed, OnBlue and
                ' OnGreen, whatever they held before.
                OnRed(R) = 0
                OnBlue(R) = 1
                OnGreen(R) = 2
                ' The flag is cleared only after ReloadMap and the resets finish. If ReloadMap
                ' throws, this map stays dirty and the loop stops, so later maps are not reloaded
                ' in this call.
                MapDirty(R) = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads exactly twelve lines from ctrls.txt in the startup folder, in the order Up, Down,
    ''' Left, Right, Interact, Clear, Walk, Retry, Display, Shoot, Change, Destroy. This must match
    ''' the order SaveControls writes.
    ''' </summary>
    Private Sub LoadControls()
        Dim Str As String
        Dim SR As New System.IO.StreamReader(Application.StartupPath & "\ctrls.txt")
        Str = SR.ReadLine
        ' Enum.Parse without the ignoreCase flag is case-sensitive, so "up" throws
        ' ArgumentException where "Up" succeeds. A numeric string such as "38" is also accepted.
        ' Comma-separated names such as "A, Shift" are combined, which matches how Keys.ToString
        ' writes modifier combinations. A missing line passes Nothing and throws
        ' ArgumentNullException.
        UpKey = System.Enum.Parse(GetType(Keys), Str)
        Str = SR.ReadLine
        DownKey = System.Enum.Parse(GetType(Keys), Str)
        Str = SR.ReadLine
        LeftKey = System.Enum.Parse(GetType(Keys), Str)
        Str = SR.ReadLine
        RightKey = System.Enum.Parse(GetType(Keys), Str)
        Str = SR.ReadLine
        InteractKey = System.Enum.Parse(GetType(Keys), Str)
        Str = SR.ReadLine
        ClearKey = System.Enum.Parse(GetType(Keys), Str)
        Str = SR.ReadLine
        WalkKey = System.Enum.Parse(GetType(Keys), Str)
        Str = SR.ReadLine
        RetryKey = System.Enum.Parse(GetType(Keys), Str)
        Str = SR.ReadLine
        DisplayKey = System.Enum.Parse(GetType(Keys), Str)
        Str = SR.ReadLine
        ShootKey = System.Enum.Parse(GetType(Keys), Str)
        Str = SR.ReadLine
        ChangeKey = System.Enum.Parse(GetType(Keys), Str)
        Str = SR.ReadLine
        ' If ctrls.txt has more than twelve lines, the extras are ignored. If it has fewer, the
        ' read fails at the first missing line, and the keys before it keep their new values.
        DestroyKey = System.Enum.Parse(GetType(Keys), Str)
        SR.Close()
    End Sub

    ''' <summary>
    ''' This StreamWriter constructor replaces any existing ctrls.txt rather than appending, so the
    ''' file always holds exactly the twelve lines written here.
    ''' </summary>
    Private Sub SaveControls()
        Dim SW As New System.IO.StreamWriter(Application.StartupPath & "\ctrls.txt")
        ' Keys.ToString gives the member name, for example "Up", or a comma-separated list for
        ' combined flags, which is the form Enum.Parse in LoadControls reads back.
        SW.WriteLine(UpKey.ToString)
        SW.WriteLine(DownKey.ToString)
        SW.WriteLine(LeftKey.ToString)
        SW.WriteLine(RightKey.ToString)
        SW.WriteLine(InteractKey.ToString)
        SW.WriteLine(ClearKey.ToString)
        SW.WriteLine(WalkKey.ToString)
        SW.WriteLine(RetryKey.ToString)
        SW.WriteLine(DisplayKey.ToString)
        SW.WriteLine(ShootKey.ToString)
        SW.WriteLine(ChangeKey.ToString)
        SW.WriteLine(DestroyKey.ToString)
        SW.Close()
    End Sub

#End Region

#Region " Handy Math "

    ''' <summary>
    ''' The result has period 4 and a trapezoid shape: it rises from 0 to 2 over [0,1), stays at 2
    ''' over [1,2), falls from 2 to 0 over [2,3), and stays at 0 over [3,4). For example, R = 0.5
    ''' gives 1, R = 1.5 gives 2, R = 2.5 gives 6 − 5 = 1, and R = 3.5 gives 0. The Double result is
    ''' narrowed to Single on return.
    ''' </summary>
    Private Function HexagonWave(ByVal R As Single) As Single
        Dim B As Double
        ' IEEERemainder computes R − 4·round(R/4), rounding to the nearest value rather than
        ' truncating. Its result therefore lies in [−2, 2], not [0, 4). For example, R = 3 gives 3
        ' − 4 = −1.
        B = Math.IEEERemainder(R, 4.0)
        ' Shifting negative remainders up by one period maps every input into [0,4). For example,
        ' R = 3 becomes −1 and then 3, which lands in the flat zero section, just as a plain
        ' modulo would.
        If B < 0.0 Then B += 4.0
        If B < 1.0 Then
            Return 2 * B
        ElseIf B < 2.0 Then
            Return 2.0
        ElseIf B < 3.0 Then
            Return 6.0 - 2 * B
        Else
            Return 0.0
        End If
    End Function

    ''' <summary>
    ''' The result has period 2 and ranges over [−1, 1]. It peaks at 1 when R is even and bottoms
    ''' out at −1 when R is odd. For example, R = 0 gives 1, R = 0.5 gives 0, R = 1 gives −1, and R
    ''' = 1.5 gives 2·1.5 − 3 = 0.
    ''' </summary>
    Private Function TriangleWave(ByVal R As Single) As Single
        Dim B As Double
        B = Math.IEEERemainder(R, 2.0)
        ' The remainder lies in [−1, 1] here, so a single addition of 2 is enough to bring it into
        ' [0,2).
        If B < 0.0 Then B += 2.0
        If B < 1.0 Then
            Return (-2 * B) + 1
        Else
            Return (2 * B) - 3.0
        End If
    End Function

    ''' <summary>
    ''' The result has period 3 and ranges over [0, 1]. It climbs from 0 to 1 over one unit, then
    ''' falls back to 0 over the next two, making a lopsided triangle. For example, R = 0.5 gives
    ''' 0.5, R = 2 gives 1.5 − 1 = 0.5, and R = 2.8 gives 0.1.
    ''' </summary>
    Private Function ScaleneWave(ByVal R As Single) As Single
        Dim B As Double
        B = Math.IEEERemainder(R, 3.0)
        ' With divisor 3, IEEERemainder returns values in [−1.5, 1.5], so adding 3 to negative
        ' results covers [0,3). For example, R = 2 first gives −1 and then 2.
        If B < 0.0 Then B += 3.0
        If B < 1.0 Then 'Has to be NO EQUALS
            Return B
        Else
            Return 1.5 - (0.5 * B)
        End If
    End Function

    ''' <summary>
    ''' The result has period 3: a unit-high triangle over [0,2), then zero over [2,3). For example,
    ''' R = 0.5 gives 0.5, R = 1.5 gives 2 − 1.5 = 0.5, and R = 2.5 gives 0. Unlike ScaleneWave, it
    ''' falls as fast as it rises and then rests for a third of each period.
    ''' </summary>
    Private Function TripointWave(ByVal R As Single) As Single
        Dim B As Double
        B = Math.IEEERemainder(R, 3.0)
        ' This uses the same shift as ScaleneWave, so an input such as R = −0.5 becomes 2.5 and
        ' returns 0.
        If B < 0.0 Then B += 3.0
        If B < 1.0 Then
            Return B
        ElseIf B < 2.0 Then
            Return 2.0 - B
        Else
            Return 0.0
        End If
    End Function

#End Region

End Class
