' Declares the fields and constants of a borderless Windows Forms window that holds a Direct3D
' device, vertex buffers and textures alongside a large three-dimensional grid of strings and many
' per-object state arrays. The designer code builds the form and disposes its components.
' Everything else is declarations, whose defaults (0, False, Nothing) hold until assigned. The
' character-class strings are joined from a few base sets, so editing a base set changes every set
' built from it. VB treats an array bound as the last index, so a bound of N gives N + 1 slots.
Imports Microsoft.DirectX.Direct3D.CustomVertex
Imports Microsoft.DirectX.Direct3D
Imports Microsoft.DirectX

Partial Public Class Form1
    Inherits System.Windows.Forms.Form
#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' Runs the base Form constructor, then InitializeComponent, which makes the window 292 by 273
    ''' client pixels with no border or control box.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Managed components are released only when disposing is True; during finalization only
        ' the base class runs.
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        '
        'Form1
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(292, 273)
        Me.ControlBox = False
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "Form1"
        Me.Text = "Form1"

    End Sub

#End Region

#Region "Game constants"
    ''' <summary>
    ''' These three are the bounds of Map, so it holds 120 × 90 × 105 = 1,134,000 strings. MM also
    ''' bounds MapDirty, OnRed, OnGreen and OnBlue, giving one entry per value of Map's third index.
    ''' </summary>
    Private Const MX As Integer = 119
    Private Const MY As Integer = 89
    Private Const MM As Integer = 104
    Private Const SCRTLWIDE As Integer = 40
    ''' <summary>
    ''' SCRTLWIDEEX and SCRTLHGTEX are kept one less than their partners (40 − 1 = 39, 30 − 1 = 29)
    ''' as separate literals, so each pair is edited together.
    ''' </summary>
    Private Const SCRTLWIDEEX As Integer = 39
    Private Const SCRTLHGT As Integer = 30
    Private Const SCRTLHGTEX As Integer = 29
    Private Const TLSZ As Integer = 20
    ''' <summary>
    ''' RBORDER equals MX × TLSZ (119 × 20 = 2380) and DBORDER equals MY × TLSZ (89 × 20 = 1780).
    ''' Both are written as literals, so a change to MX, MY or TLSZ does not carry over to them.
    ''' </summary>
    Private Const RBORDER As Integer = 2380
    Private Const DBORDER As Integer = 1780
    Private Const GX As Integer = 9
    Private Const GY As Integer = 11
    Private Const MOVEMENTRESOLUTION As Integer = 1
    Private Const LOWRESOLUTION As Integer = 4
    Private Const RAPIDSRESOLUTION As Integer = 1
    Private Const MOVEMENTSIZE As Integer = 4
    Private Const SELFSIZE As Integer = 16
    Private Const TELEPORTCOOLDOWNMAX As Integer = 8
    Private Const TURNCOOLDOWNMAX As Integer = 4
    Private Const BEASTSIZE As Integer = 20
    Private Const BULLETSIZE As Integer = 16
    Private Const BULLETFLIGHTTIME As Integer = 10800
    ''' <summary>
    ''' HALFBULLETSIZE equals BULLETSIZE / 2 (16 / 2 = 8) but is its own literal, so the two change
    ''' together.
    ''' </summary>
    Private Const HALFBULLETSIZE As Integer = 8
    Private Const SELFBULLETCENTER As Integer = 0
    Private Const TOGGLEXYRATE As Integer = 128
    Private Const JUMPLIMIT As Integer = 4
    ''' <summary>
    ''' 4095 is 2^12 − 1, a mask with the low twelve bits set.
    ''' </summary>
    Private Const FULLSFLAGS As Integer = 4095
    Private Const DARKSIDERMAX As Integer = 107
    Private Const CHARACTERCOUNT As Integer = 90
    Private Const CHARLINECOUNT As Integer = 35
    Private Const LIFTSMAX As Integer = 4
    Private Const BEASTSMAX As Integer = 4
    Private Const STARSMAX As Integer = 8
    Private Const EXPLOSIONSMAX As Integer = 16
    Private Const BULLETSMAX As Integer = 9
    Private Const LIGHTHEIGHT As Single = 248.0F
    Private Const MAXIMUMSCORE As Integer = 13700
    Private Const HEIGHTCLIPPER As Single = 64.0F
    Private Const WINDSMAX As Integer = 3
    Private Const ANIMFRAMECT As Integer = 4
    ''' <summary>
    ''' PiHalf through PiSixth are Pi divided by 2 to 6, and IRThree is 1 / √3. dTX and dTY are
    ''' exactly 1/64 and 1/32, which a Single holds without rounding.
    ''' </summary>
    Private Const Pi As Single = 3.1415927F
    Private Const PiHalf As Single = 1.5707964F
    Private Const PiThird As Single = 1.0471976F
    Private Const PiFourth As Single = 0.7853982F
    Private Const PiFifth As Single = 0.62831855F
    Private Const PiSixth As Single = 0.5235988F
    Private Const RootTwo As Single = 1.4142135F
    Private Const RootThree As Single = 1.7320508F
    Private Const IRThree As Single = 0.57735026F
    Private Const dTX As Single = 0.015625F
    Private Const dTY As Single = 0.03125F
#End Region

#Region "Constants and Public Variables for matching letters to Ascii codes"
    Private Const Chr24 As String = Chr(24)
    Private Const Chr25 As String = Chr(25)
    Private Const Chr23 As String = Chr(23)
    Private Const Chr17 As String = Chr(17)
    Private Const Chr18 As String = Chr(18)
    Private Const Chr19 As String = Chr(19)
    Private Const Chr20 As String = Chr(20)
    Private Const Chr21 As String = Chr(21)
    Private Const Chr28 As String = Chr(28)
    Private Const Chr29 As String = Chr(29)
    Private Const Chr30 As String = Chr(30)
    Private Const Chr31 As String = Chr(31)
    Private Const Chr27 As String = Chr(27)
    Private Const Chr26 As String = Chr(26) 'Cursor. Replaced with invisible space on first loop.
    ''' <summary>
    ''' ChrW takes the Unicode code point directly, whereas Chr above 127 depends on the system ANSI
    ''' code page. The higher codes inside the strings below are also written with ChrW.
    ''' </summary>
    Private Const Chr141 As String = ChrW(141)
    Private Const Chr127 As String = Chr(127)
    Private Const ChrBelts As String = "" 'We don't use this anymore.
#End Region

#Region "Constants and variables for defining characters according to type"
    ''' <summary>
    ''' The en dash and ChrW(160), the no-break space, are distinct from the ordinary "-" and space,
    ''' so they never match those characters.
    ''' </summary>
    Private Const NotHyphen As String = "–"
    Private Const NotSpace As String = ChrW(160)
    'internal constants and variables
    Private Const SrcBLeftWll As String = "BEHIKLMbehiklm"
    Private Const SrcBUpWll As String = "AEFGKLNaefgkln"
    Private Const SrcBRightWll As String = "DFHJKMNdfhjkmn"
    Private Const SrcBDownWll As String = "CGIJLMNcgijlmn"
    ''' <summary>
    ''' WaterChars repeats PlainWaters' fifteen characters and adds "vwxy" as a separate literal, so
    ''' the two are edited together. WaterChars feeds AquaBasedChars, UnsuitableRep, OPPChars,
    ''' WalkingFishChars and Unbombable.
    ''' </summary>
    Private Const PlainWaters As String = "ñòóôõö÷øùúûüýþÿ"
    Private Const WaterChars As String = "ñòóôõö÷øùúûüýþÿvwxy"
    Private Const AquaBasedChars As String = WaterChars + "[\]=" + Chr23 + Chr24 + Chr25
    Private Const DirtyChars As String = "âãäåæçèéêëìíîïð"
    Private Const StreetChars As String = Chr127 + "€" + ChrW(&H81) + "‚ƒ„…†‡ˆ‰"
    ''' <summary>
    ''' SustWall is part of both SustChars and GeneralWall, and through GeneralWall it is part of
    ''' every Des* wall set, Anapalmic and OPPChars. Adding a character here widens all of them.
    ''' </summary>
    Private Const SustWall As String = "1+$,()*PRT`ŠŒ‘Ÿ¡¨¥¦³" + ChrW(&H94) 'Which wall characters are considered Ambivalent tiles.
    Private Const SustChars As String = "-.<>‹" + ChrW(&H8F) + "™" + NotSpace + "¢§©ª«¬" + ChrW(&HAD) + "®¯°±²" + SustWall + ChrW(&H93)
    Private Const NoJetChars As String = "/?""#’º›œ"
    Private Const GeneralWall As String = "3/?""#_‹Ž’ºš›œ" + ChrW(&H9D) + "ž´–" + SustWall
    ''' <summary>
    ''' Each destination facet uses the opposite source set: left uses SrcBRightWll, up uses
    ''' SrcBDownWll, right uses SrcBLeftWll and down uses SrcBUpWll. The corner variants start from
    ''' that same source set and GeneralWall, then append further letters.
    ''' </summary>
    Private Const DesBLeftWll As String = "5" + SrcBRightWll + "t" + GeneralWall 'Left-Facing Wall Facet
    Private Const DesBLeftUpCrnWll As String = SrcBRightWll + GeneralWall + "5CGILcgilt"
    Private Const DesBLeftDnCrnWll As String = SrcBRightWll + GeneralWall + "5AEILaeilt"
    Private Const DesBUpWll As String = "5" + SrcBDownWll + "u" + GeneralWall 'Top-Facing Wall Facet
    Private Const DesBUpLfCrnWll As String = SrcBDownWll + GeneralWall + "5DFHKdfhku"
    Private Const DesBUpRtCrnWll As String = SrcBDownWll + GeneralWall + "5BEHKbehku"
    Private Const DesBRightWll As String = "5" + SrcBLeftWll + "r" + GeneralWall 'Right-Facing Wall Facet
    Private Const DesBRightUpCrnWll As String = SrcBLeftWll + GeneralWall + "5CGJNcgjnr"
    Private Const DesBRightDnCrnWll As String = SrcBLeftWll + GeneralWall + "5AFGNafgnr"
    Private Const DesBDownWll As String = SrcBUpWll + "s" + GeneralWall 'Down-Facing Wall Facet
    Private Const DesBDownLfCrnWll As String = SrcBUpWll + GeneralWall + "DHJMdjhms"
    Private Const DesBDownRtCrnWll As String = SrcBUpWll + GeneralWall + "BHIMbhims"
    Private Const Crevices As String = ";{|}"

    'The unfreezables and burnables have a common characteristic in that the default wall can induce loops and infinite empty holes by way of iterative 
    'bifrost generation, where the disjunctive procedure only adds one obstacle, but perpetually produces more default tiles if followed in 8 directions. 
    'This unfortunately would make the unfreezables and burnables unsuitable for smart bifrosts. They can not fall into the default walls, they must become instantly destroyed.
    Private Const Unfreezables As String = "$?!/OQSUVWopqrstuz ABCDEFGHIJKLMNabcdefghijklmn""#9:35•—³º;{–" + Chr18 + StreetChars + Chr19 + Chr20
    Private Const Burnables As String = "06794ABCDEFGHIJKLMNOQS=abcdefghijklmn#"",.-"

    Private Const UnsuitableRep As String = "135<>ABCDEFGHIJKLMNabcdefghijklmnUVWXYopqrstuvwxy*()+-""#!?,/`Š‹ŒŽ‘’šŸ›_¦–" + WaterChars + ChrW(&H94)

    Private Const Anapalmic As String = ":ZzOQSUVWopqrstu ?!/" + Crevices + Chr18 + GeneralWall + StreetChars + "2"

#End Region
    Private Const OPPChars As String = "5ABCDEFGHIJKLMNabcdefghijklmn$³" + WaterChars + ";{|}–" + GeneralWall          ' Notifyable Platform Chars.
    Private Const HookableChars As String = "1$,()*PRT’ŽŸ¡¦–" + ChrW(&H94)  'This group contrasts with belts.
    ''' <summary>
    ''' WaveBlocker includes all of HookableChars, so a character added there joins WaveBlocker as
    ''' well.
    ''' </summary>
    Private Const WaveBlocker As String = "`+Y^š›" + ChrW(&H9D) + "ž´" + Chr141 + HookableChars
    Private Const WalkingFishChars As String = WaterChars + "9!" + Chr23 + Chr24 + Chr25
    Private Const FireyChars As String = "^~" + Chr141 'Where crinkles can not be.
    Private Const Unbombable As String = "’º" + Crevices + WaterChars

    ''' <summary>
    ''' The Direct3D device and the PresentParameters that describe its presentation both start as
    ''' Nothing.
    ''' </summary>
    Private D9 As Direct3D.Device
    Private PsPms As PresentParameters
    Private Running As Boolean
    Private Tick As Integer
    Private Bbx As Sonic3

    ''' <summary>
    ''' TransformedColoredTextured vertices carry screen-space positions that skip the world, view
    ''' and projection transforms, plus a color and texture coordinates. Map, text and timer keep
    ''' vertex arrays here, while SpriteBfr and UnderBfr are paired only with Integer counts.
    ''' </summary>
    Private MapBfr As VertexBuffer
    Private MapVs() As TransformedColoredTextured
    Private SpriteBfr As VertexBuffer
    Private SpriteVertices As Integer
    Private TextBfr As VertexBuffer
    Private TextVs() As TransformedColoredTextured
    Private TimerBfr As VertexBuffer
    Private TimerVs() As TransformedColoredTextured
    Private UnderBfr As VertexBuffer
    Private UnderVertices As Integer
    ''' <summary>
    ''' Four textures, indexes 0 to 3.
    ''' </summary>
    Private Tx(3) As Texture
    Private SpriTx As Texture
    Private FontTx As Texture
    Private CldTx As Texture
    Private ScrPxWide As Integer
    Private ScrPxHgt As Integer
    Private TileStrideX As Single
    Private TileStrideY As Single
    ''' <summary>
    ''' Each string element starts as Nothing, not an empty string, until assigned.
    ''' </summary>
    Private Map(MX, MY, MM) As String
    ''' <summary>
    ''' Ten by twelve Integer entries from the bounds GX and GY, all starting at 0.
    ''' </summary>
    Private WorldMapIndex(GX, GY) As Integer

    Private MapID As Integer
    Private MapPrev As Integer
    Private MapDirty(MM) As Boolean

    Private Self As Point
    Private SDir As Integer
    Private SHigh As Single
    Private SGV As Point
    Private Pyramid As Point
    Private Ito As Point
    Private SavePointSelf As Point
    Private SavePointSGV As Point

    Private LandResolve As Integer

    ''' <summary>
    ''' Matrix is a value type whose default is all zeros, not the identity, so Mtrx must be
    ''' assigned before use as a transform.
    ''' </summary>
    Private Mtrx As Matrix

    ''' <summary>
    ''' Skilift and SkiHigh share LIFTSMAX as their bound, giving five parallel slots where one
    ''' index addresses both. Beasts with BeastHigh and Explosions with ExplosionFrame are paired
    ''' the same way.
    ''' </summary>
    Private Skilift(LIFTSMAX) As Point
    Private SkiHigh(LIFTSMAX) As Single
    Private SelfLift As Byte
    Private MvmtIdx As Byte

    Private Beasts(BEASTSMAX) As Point
    Private BeastHigh(BEASTSMAX) As Single

    Private Explosions(EXPLOSIONSMAX) As Point
    Private ExplosionFrame(EXPLOSIONSMAX) As Integer

    Private WindLeft(WINDSMAX) As Integer

    Private WindsEnabled As Boolean

    ''' <summary>
    ''' Twelve entries, indexes 0 to 11.
    ''' </summary>
    Private TimeSplits(11) As Integer
    Private ExitCooldown As Integer

    Private Cursorloc As Integer
    Private ControlCursorloc As Integer


    Private Filename As String
    Private Dispmode As DispModes

    ''' <summary>
    ''' 161 entries, indexes 0 to 160.
    ''' </summary>
    Private CusText(160) As String
    Private CusLines As Integer

    Private TextTimer As Integer
    Private SecTick As Integer
    Private ScrollDir As Integer

    ''' <summary>
    ''' RNG starts as Nothing, so it has to be constructed before any draw.
    ''' </summary>
    Private RNG As Random
    ''' <summary>
    ''' StarSplash, StarVelocity and SAng are parallel arrays of nine entries each, bounded by
    ''' STARSMAX.
    ''' </summary>
    Private StarSplash(STARSMAX) As PointF
    Private StarVelocity(STARSMAX) As PointF
    Private SAng(STARSMAX) As Single
    Private StarTimer As Integer

    Private HasRaft As Boolean
    Private HasJumpBoots As Boolean

    Private RedKeys As Integer 'Purple
    Private GreenKeys As Integer  'Gray
    Private BlueKeys As Integer   'Turquoise

    Private Passes As Integer

    Private IconCount As Integer 'Magic Lamps Collected

    Private CarModels As Integer

    Private SFlagFlags As Integer

    Private Score As Integer

    Private TeleportCooldown As Integer

    Private Ts As Single
    Private DepthMark As Integer

    Private HasDepth As Boolean

    Private ZenithMode As Boolean
    Private Resolute As Integer

    Private AreaName As String

    Private TurnCooldown As Integer
    Private JumpCooldown As Integer

    Private EventIndicator As Integer
    Private EventCtr As Integer
    Private BeastSet As Integer
    Private GoBeast As Integer

    Private FogEnable As Boolean
    Private RainEnable As Boolean
    Private AlertEnable As Boolean

    Private HasExtinguisher As Boolean
    Private HasShockWave As Boolean
    Private HasNapalm As Boolean
    Private HasFreezebeam As Boolean

    Private WeaponCycler As Integer

    ''' <summary>
    ''' In VB.NET one As clause applies to every name in the list, so all four flags are Boolean.
    ''' The key lists below are likewise all Keys.
    ''' </summary>
    Private Springtime, Summertime, Autumntime, Wintertime As Boolean


    ''' <summary>
    ''' Ten slots, indexes 0 to BULLETSMAX.
    ''' </summary>
    Private Bullets(BULLETSMAX) As Bullet


    Private DarksideIndexHook As Integer
    Private DarksideRange As Integer
    ''' <summary>
    ''' 108 entries, indexes 0 to DARKSIDERMAX.
    ''' </summary>
    Private Darksiders(DARKSIDERMAX) As Darksider
    Private UpKey, DownKey, LeftKey, RightKey As Keys
    Private InteractKey, ClearKey, WalkKey, RetryKey, DisplayKey, ShootKey, ChangeKey, DestroyKey As Keys
    Private ModifyKey As Boolean

    Private OnRed(MM) As Byte
    Private OnGreen(MM) As Byte
    Private OnBlue(MM) As Byte

    Private GoLeft As Boolean
    Private GoUp As Boolean
    Private GoRight As Boolean
    Private GoDown As Boolean


End Class
