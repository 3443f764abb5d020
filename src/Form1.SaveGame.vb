' Writes the current game state to a text file as one value per line, in a fixed order: 22 scalar
' fields, then 12 time splits, then a long run of single cells read from the three-index Map array
' at hard-coded coordinates. Nothing in the file names its fields, so a value's meaning depends
' only on its line position. Any code that reads this file back must read the lines in exactly
' this order. The SavePointSelf and SavePointSGV fields are also set to the current Self and SGV,
' so the in-memory save point matches the position just written to disk.
Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' FN is the target path. A Nothing path does nothing at all: no file is created and the save
    ''' point fields are left unchanged. Any other path goes straight to StreamWriter, which creates
    ''' the file or overwrites an existing one.
    ''' </summary>
    Private Sub SaveGame(ByVal FN As String)
        If Not FN Is Nothing Then
            ' Used only as the index of the time-split loop below.
            Dim X As Integer
            ' StreamWriter opened on a path writes text in the library's default encoding, UTF-8.
            ' The file is only complete and released once Close runs at the end of this method.
            Dim MyStream As New StreamWriter(FN)
            SavePointSelf = Self
            SavePointSGV = SGV
            MyStream.WriteLine(Self.X.ToString)
            MyStream.WriteLine(Self.Y.ToString)
            MyStream.WriteLine(SGV.X.ToString)
            MyStream.WriteLine(SGV.Y.ToString)
            MyStream.WriteLine(HasRaft.ToString)
            MyStream.WriteLine(RedKeys.ToString)
            MyStream.WriteLine(GreenKeys.ToString)
            MyStream.WriteLine(BlueKeys.ToString)
            MyStream.WriteLine(Passes.ToString)
            MyStream.WriteLine(HasJumpBoots.ToString)
            MyStream.WriteLine(HasExtinguisher.ToString)
            MyStream.WriteLine(HasShockWave.ToString)
            MyStream.WriteLine(HasNapalm.ToString)
            MyStream.WriteLine(HasFreezebeam.ToString)
            MyStream.WriteLine(Wintertime.ToString)
            MyStream.WriteLine(Springtime.ToString)
            MyStream.WriteLine(Summertime.ToString)
            MyStream.WriteLine(Autumntime.ToString)
            MyStream.WriteLine(IconCount.ToString)
            MyStream.WriteLine(SFlagFlags.ToString)
            MyStream.WriteLine(Score.ToString)
            MyStream.WriteLine(Tick.ToString)

            ' The loop bound is inclusive, so 12 splits are written, for indices 0
            ' through 11. TimeSplits needs at least 12 elements or this throws partway through the
            ' file.
            For X = 0 To 11
                MyStream.WriteLine(TimeSplits(X).ToString)
            Next

            MyStream.WriteLine(Map(83, 32, 0))
            MyStream.WriteLine(Map(81, 43, 0))
            MyStream.WriteLine(Map(62, 48, 0))
            MyStream.WriteLine(Map(74, 50, 0))

            ' The blank lines between groups only separate the source visually. The output is one
            ' continuous run of lines with no markers between groups.
            MyStream.WriteLine(Map(71, 71, 0))
            MyStream.WriteLine(Map(54, 74, 0))
            MyStream.WriteLine(Map(73, 80, 0))
            MyStream.WriteLine(Map(44, 85, 0))

            MyStream.WriteLine(Map(55, 80, 1))
            MyStream.WriteLine(Map(52, 82, 1))
            MyStream.WriteLine(Map(58, 82, 1))

            MyStream.WriteLine(Map(11, 41, 2))
            MyStream.WriteLine(Map(17, 42, 2))
            MyStream.WriteLine(Map(52, 60, 2))

            ' Across the whole run, the writes go in ascending order of the third index, then the
            ' second, then the first. Where several cells share a third index they sit next to
            ' each other, as with the four cells here whose third index is 5.
            MyStream.WriteLine(Map(105, 65, 3))
            MyStream.WriteLine(Map(10, 52, 4))
            MyStream.WriteLine(Map(106, 17, 5))
            MyStream.WriteLine(Map(105, 26, 5))

            MyStream.WriteLine(Map(89, 51, 5))
            MyStream.WriteLine(Map(91, 54, 5))
            MyStream.WriteLine(Map(97, 69, 5))
            MyStream.WriteLine(Map(115, 76, 5))

            MyStream.WriteLine(Map(78, 73, 7))
            MyStream.WriteLine(Map(25, 5, 8))
            MyStream.WriteLine(Map(46, 14, 8))
            MyStream.WriteLine(Map(100, 23, 8))
            MyStream.WriteLine(Map(79, 56, 8))

            MyStream.WriteLine(Map(64, 11, 10))
            MyStream.WriteLine(Map(71, 16, 10))
            MyStream.WriteLine(Map(97, 47, 10))
            MyStream.WriteLine(Map(102, 72, 10))

            MyStream.WriteLine(Map(78, 19, 11))
            MyStream.WriteLine(Map(67, 20, 11))
            MyStream.WriteLine(Map(74, 42, 11))

            MyStream.WriteLine(Map(91, 83, 14))
            MyStream.WriteLine(Map(114, 6, 15))
            MyStream.WriteLine(Map(27, 17, 16))
            MyStream.WriteLine(Map(100, 69, 16))

            MyStream.WriteLine(Map(55, 4, 17))
            MyStream.WriteLine(Map(67, 4, 17))
            MyStream.WriteLine(Map(79, 4, 17))
            MyStream.WriteLine(Map(42, 6, 17))
            MyStream.WriteLine(Map(52, 6, 17))
            MyStream.WriteLine(Map(33, 8, 17))
            MyStream.WriteLine(Map(87, 13, 17))

            MyStream.WriteLine(Map(48, 29, 18))
            MyStream.WriteLine(Map(12, 50, 18))
            MyStream.WriteLine(Map(66, 78, 18))
            MyStream.WriteLine(Map(15, 85, 18))

            MyStream.WriteLine(Map(51, 7, 19))
            MyStream.WriteLine(Map(12, 36, 19))
            MyStream.WriteLine(Map(87, 59, 19))

            MyStream.WriteLine(Map(50, 84, 19))
            MyStream.WriteLine(Map(1, 85, 19))

            ' Inserting a new cell anywhere in this run moves every later Map value down by one
            ' line. A reader that still uses the old positions would then give each later cell its
            ' neighbour's value.
            MyStream.WriteLine(Map(2, 2, 21))
            MyStream.WriteLine(Map(117, 2, 21))
            MyStream.WriteLine(Map(3, 5, 21))
            MyStream.WriteLine(Map(115, 5, 21))
            MyStream.WriteLine(Map(4, 8, 21))

            MyStream.WriteLine(Map(74, 9, 21))

            MyStream.WriteLine(Map(50, 54, 21))

            MyStream.WriteLine(Map(116, 62, 21))

            MyStream.WriteLine(Map(115, 85, 21))

            ' Only the listed cells are saved. Any Map cell not named here keeps no record in the
            ' file, whatever its value when the save runs.
            MyStream.WriteLine(Map(113, 49, 22))
            MyStream.WriteLine(Map(1, 2, 23))
            MyStream.WriteLine(Map(32, 2, 23))
            MyStream.WriteLine(Map(12, 26, 23))
            MyStream.WriteLine(Map(58, 40, 23))
            MyStream.WriteLine(Map(34, 55, 23))
            MyStream.WriteLine(Map(14, 56, 24))
            MyStream.WriteLine(Map(35, 18, 25))
            MyStream.WriteLine(Map(23, 5, 26))
            MyStream.WriteLine(Map(113, 56, 28))
            MyStream.WriteLine(Map(106, 28, 30))
            MyStream.WriteLine(Map(107, 36, 30))
            MyStream.WriteLine(Map(108, 62, 30))
            MyStream.WriteLine(Map(12, 21, 31))

            MyStream.WriteLine(Map(106, 6, 32))
            MyStream.WriteLine(Map(15, 32, 32))
            MyStream.WriteLine(Map(70, 64, 32))


            MyStream.WriteLine(Map(68, 11, 33))
            MyStream.WriteLine(Map(17, 35, 33))
            MyStream.WriteLine(Map(58, 67, 33))
            MyStream.WriteLine(Map(23, 39, 34))
            MyStream.WriteLine(Map(71, 79, 34))
            MyStream.WriteLine(Map(30, 70, 36))

            MyStream.WriteLine(Map(36, 36, 37))
            MyStream.WriteLine(Map(83, 37, 37))
            MyStream.WriteLine(Map(46, 42, 37))
            MyStream.WriteLine(Map(79, 48, 37))
            MyStream.WriteLine(Map(71, 51, 38))
            MyStream.WriteLine(Map(71, 15, 39))

            MyStream.WriteLine(Map(20, 30, 40))
            MyStream.WriteLine(Map(108, 30, 40))
            MyStream.WriteLine(Map(112, 52, 40))

            MyStream.WriteLine(Map(37, 4, 43))
            MyStream.WriteLine(Map(115, 80, 43))
            MyStream.WriteLine(Map(115, 84, 43))
            MyStream.WriteLine(Map(24, 86, 44))

            MyStream.WriteLine(Map(1, 37, 45))
            MyStream.WriteLine(Map(88, 87, 45))
            MyStream.WriteLine(Map(19, 4, 46))

            MyStream.WriteLine(Map(37, 35, 46))

            ' Cells that are next to each other, such as (48, 7) and (49, 7) here, are still
            ' written one line each. There is no range or run-length form.
            MyStream.WriteLine(Map(8, 6, 47))
            MyStream.WriteLine(Map(87, 6, 47))
            MyStream.WriteLine(Map(48, 7, 47))
            MyStream.WriteLine(Map(49, 7, 47))
            MyStream.WriteLine(Map(104, 7, 47))
            MyStream.WriteLine(Map(117, 15, 47))
            MyStream.WriteLine(Map(22, 22, 47))
            MyStream.WriteLine(Map(26, 27, 47))
            MyStream.WriteLine(Map(81, 31, 47))

            MyStream.WriteLine(Map(31, 46, 48))
            MyStream.WriteLine(Map(86, 7, 49))
            MyStream.WriteLine(Map(44, 34, 50))

            MyStream.WriteLine(Map(40, 49, 51))
            MyStream.WriteLine(Map(43, 79, 51))
            MyStream.WriteLine(Map(70, 65, 54))
            MyStream.WriteLine(Map(50, 25, 55))
            MyStream.WriteLine(Map(36, 81, 56))
            ' These five cells are consecutive first indices 38 through 42 on the same second and
            ' third index, each saved separately.
            MyStream.WriteLine(Map(38, 63, 58))
            MyStream.WriteLine(Map(39, 63, 58))
            MyStream.WriteLine(Map(40, 63, 58))
            MyStream.WriteLine(Map(41, 63, 58))
            MyStream.WriteLine(Map(42, 63, 58))

            MyStream.WriteLine(Map(65, 35, 59))
            MyStream.WriteLine(Map(30, 84, 59))
            MyStream.WriteLine(Map(73, 25, 61))
            MyStream.WriteLine(Map(22, 26, 61))
            MyStream.WriteLine(Map(59, 20, 62))


            MyStream.WriteLine(Map(84, 16, 63))
            MyStream.WriteLine(Map(82, 28, 63))
            MyStream.WriteLine(Map(22, 35, 63))

            MyStream.WriteLine(Map(44, 46, 64))
            MyStream.WriteLine(Map(116, 23, 65))
            MyStream.WriteLine(Map(105, 5, 66))
            MyStream.WriteLine(Map(75, 28, 66))
            MyStream.WriteLine(Map(75, 30, 66))

            MyStream.WriteLine(Map(72, 20, 67))
            MyStream.WriteLine(Map(36, 45, 67))
            MyStream.WriteLine(Map(46, 45, 67))
            MyStream.WriteLine(Map(33, 51, 67))
            MyStream.WriteLine(Map(73, 54, 67))
            MyStream.WriteLine(Map(109, 84, 67))

            ' The third index 69 group continues below with seven cells, all sorted by second
            ' index and then first index. This matches the ordering used throughout the run.
            MyStream.WriteLine(Map(63, 11, 68))
            MyStream.WriteLine(Map(45, 44, 68))
            MyStream.WriteLine(Map(74, 79, 68))
            MyStream.WriteLine(Map(44, 26, 69))
            MyStream.WriteLine(Map(109, 33, 69))
            MyStream.WriteLine(Map(47, 54, 69))
            MyStream.WriteLine(Map(106, 64, 69))
            MyStream.WriteLine(Map(13, 78, 69))
            MyStream.WriteLine(Map(63, 78, 69))
            MyStream.WriteLine(Map(48, 79, 69))

            MyStream.WriteLine(Map(30, 53, 70))
            MyStream.WriteLine(Map(101, 59, 71))
            MyStream.WriteLine(Map(63, 80, 71))
            MyStream.WriteLine(Map(88, 66, 72))

            MyStream.WriteLine(Map(67, 4, 73))
            MyStream.WriteLine(Map(85, 32, 73))
            MyStream.WriteLine(Map(51, 52, 73))
            MyStream.WriteLine(Map(99, 64, 73))

            MyStream.WriteLine(Map(44, 7, 74))
            MyStream.WriteLine(Map(56, 8, 74))
            MyStream.WriteLine(Map(84, 9, 74))
            MyStream.WriteLine(Map(66, 57, 74))
            MyStream.WriteLine(Map(4, 76, 74))
            MyStream.WriteLine(Map(55, 79, 74))
            MyStream.WriteLine(Map(94, 83, 74))
            MyStream.WriteLine(Map(68, 2, 75))
            MyStream.WriteLine(Map(93, 9, 76))

            MyStream.WriteLine(Map(107, 66, 76))
            MyStream.WriteLine(Map(114, 32, 77))
            MyStream.WriteLine(Map(5, 68, 77))
            MyStream.WriteLine(Map(15, 77, 77))
            MyStream.WriteLine(Map(17, 79, 77))
            MyStream.WriteLine(Map(93, 31, 78))
            MyStream.WriteLine(Map(102, 33, 78))
            MyStream.WriteLine(Map(31, 52, 78))
            MyStream.WriteLine(Map(8, 62, 78))
            MyStream.WriteLine(Map(8, 66, 78))
            MyStream.WriteLine(Map(8, 69, 78))

            MyStream.WriteLine(Map(67, 24, 79))
            MyStream.WriteLine(Map(63, 60, 79))
            MyStream.WriteLine(Map(48, 78, 79))

            MyStream.WriteLine(Map(46, 3, 80))
            MyStream.WriteLine(Map(116, 3, 80))

            MyStream.WriteLine(Map(100, 41, 80))
            MyStream.WriteLine(Map(100, 57, 80))
            MyStream.WriteLine(Map(92, 86, 80))

            MyStream.WriteLine(Map(106, 3, 81))
            MyStream.WriteLine(Map(84, 6, 81))
            MyStream.WriteLine(Map(10, 35, 81))
            MyStream.WriteLine(Map(64, 37, 81))
            MyStream.WriteLine(Map(63, 47, 81))
            MyStream.WriteLine(Map(5, 83, 81))

            MyStream.WriteLine(Map(71, 22, 82))
            MyStream.WriteLine(Map(112, 50, 82))

            MyStream.WriteLine(Map(111, 27, 83))
            MyStream.WriteLine(Map(44, 31, 83))
            MyStream.WriteLine(Map(29, 49, 83))
            MyStream.WriteLine(Map(54, 69, 83))
            MyStream.WriteLine(Map(97, 72, 83))
            MyStream.WriteLine(Map(7, 77, 83))
            MyStream.WriteLine(Map(22, 78, 83))

            MyStream.WriteLine(Map(56, 64, 84))

            MyStream.WriteLine(Map(86, 41, 85))
            MyStream.WriteLine(Map(79, 27, 87))
            MyStream.WriteLine(Map(91, 30, 87))

            MyStream.WriteLine(Map(42, 36, 87))
            MyStream.WriteLine(Map(44, 65, 90))
            MyStream.WriteLine(Map(65, 68, 90))
            MyStream.WriteLine(Map(74, 45, 91))

            MyStream.WriteLine(Map(77, 33, 92))
            MyStream.WriteLine(Map(54, 45, 92))
            MyStream.WriteLine(Map(79, 65, 92))

            MyStream.WriteLine(Map(71, 47, 93))
            MyStream.WriteLine(Map(61, 49, 93))
            MyStream.WriteLine(Map(92, 60, 93))

            MyStream.WriteLine(Map(1, 6, 95))
            MyStream.WriteLine(Map(12, 7, 95))
            MyStream.WriteLine(Map(101, 12, 95))
            MyStream.WriteLine(Map(49, 33, 95))
            MyStream.WriteLine(Map(89, 73, 95))
            MyStream.WriteLine(Map(90, 86, 95))

            ' This group of fifteen cells, all with third index 96, is the largest single group in
            ' the run.
            MyStream.WriteLine(Map(29, 5, 96))
            MyStream.WriteLine(Map(72, 5, 96))
            MyStream.WriteLine(Map(105, 11, 96))
            MyStream.WriteLine(Map(103, 23, 96))
            MyStream.WriteLine(Map(15, 27, 96))
            MyStream.WriteLine(Map(45, 27, 96))
            MyStream.WriteLine(Map(4, 29, 96))
            MyStream.WriteLine(Map(80, 31, 96))
            MyStream.WriteLine(Map(58, 34, 96))
            MyStream.WriteLine(Map(20, 37, 96))
            MyStream.WriteLine(Map(91, 38, 96))
            MyStream.WriteLine(Map(18, 52, 96))
            MyStream.WriteLine(Map(97, 61, 96))
            MyStream.WriteLine(Map(14, 84, 96))
            MyStream.WriteLine(Map(96, 86, 96))

            MyStream.WriteLine(Map(55, 9, 97))
            MyStream.WriteLine(Map(36, 14, 97))
            MyStream.WriteLine(Map(22, 16, 97))
            MyStream.WriteLine(Map(90, 21, 97))
            MyStream.WriteLine(Map(66, 23, 97))
            MyStream.WriteLine(Map(44, 42, 97))
            MyStream.WriteLine(Map(97, 55, 97))
            MyStream.WriteLine(Map(43, 64, 97))

            ' Even when two cells share a second index, such as (6, 20) and (25, 20), their order
            ' still follows the first index, so the sort pattern holds.
            MyStream.WriteLine(Map(86, 14, 98))
            MyStream.WriteLine(Map(6, 20, 98))
            MyStream.WriteLine(Map(25, 20, 98))
            MyStream.WriteLine(Map(94, 23, 98))
            MyStream.WriteLine(Map(33, 26, 98))
            MyStream.WriteLine(Map(32, 36, 98))
            MyStream.WriteLine(Map(42, 51, 98))
            MyStream.WriteLine(Map(115, 52, 98))
            MyStream.WriteLine(Map(86, 64, 98))
            MyStream.WriteLine(Map(4, 65, 98))
            MyStream.WriteLine(Map(86, 72, 98))
            MyStream.WriteLine(Map(39, 75, 98))
            MyStream.WriteLine(Map(56, 80, 98))
            MyStream.WriteLine(Map(108, 88, 98))

            MyStream.WriteLine(Map(14, 8, 99))
            MyStream.WriteLine(Map(66, 19, 99))
            MyStream.WriteLine(Map(102, 45, 99))
            MyStream.WriteLine(Map(114, 45, 99))
            MyStream.WriteLine(Map(9, 48, 99))
            MyStream.WriteLine(Map(2, 50, 99))
            MyStream.WriteLine(Map(31, 68, 99))
            MyStream.WriteLine(Map(46, 70, 99))
            MyStream.WriteLine(Map(18, 74, 99))
            MyStream.WriteLine(Map(14, 81, 99))
            MyStream.WriteLine(Map(24, 87, 99))

            MyStream.WriteLine(Map(43, 11, 100))
            MyStream.WriteLine(Map(85, 46, 100))
            MyStream.WriteLine(Map(60, 76, 100))

            MyStream.WriteLine(Map(47, 4, 101))
            MyStream.WriteLine(Map(5, 16, 101))
            MyStream.WriteLine(Map(72, 24, 101))
            MyStream.WriteLine(Map(60, 34, 101))
            MyStream.WriteLine(Map(5, 36, 101))
            MyStream.WriteLine(Map(70, 56, 101))
            MyStream.WriteLine(Map(90, 61, 101))
            MyStream.WriteLine(Map(97, 62, 101))
            MyStream.WriteLine(Map(84, 79, 101))
            MyStream.WriteLine(Map(46, 86, 101))
            MyStream.WriteLine(Map(14, 87, 101))

            MyStream.WriteLine(Map(69, 39, 102))
            MyStream.WriteLine(Map(97, 48, 102))
            MyStream.WriteLine(Map(115, 48, 102))
            MyStream.WriteLine(Map(55, 56, 102))
            MyStream.WriteLine(Map(75, 63, 102))
            MyStream.WriteLine(Map(115, 64, 102))
            MyStream.WriteLine(Map(109, 81, 102))

            MyStream.WriteLine(Map(77, 53, 103))

            MyStream.WriteLine(Map(99, 63, 104))
            MyStream.WriteLine(Map(100, 63, 104))
            MyStream.WriteLine(Map(42, 84, 104))
            MyStream.WriteLine(Map(52, 84, 104))

            ' Close flushes any buffered text to disk and releases the file. The saved file holds
            ' 333 lines: 22 scalars, 12 time splits and 299 Map cells.
            MyStream.Close()
        End If
    End Sub

End Class
