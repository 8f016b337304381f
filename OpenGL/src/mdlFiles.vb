' Reads the game's settings and level layouts from XML files next to the executable into public
' module variables, which the drawing and texture code then reads directly. LoadFiles must run
' first, because it sets DataPath and the field sizes that LoadLevel uses to work out brick width.
' Both loaders share one XmlDocument, whose contents each Load replaces, and look values up by
' XPath, parsing numbers with the invariant culture. LoadLevel builds a table of brick types, then
' a grid of bricks copied from that table. Any missing node or bad value ends the program through
' DoErrorFatal.
Imports System.Xml
Module mdlFiles

    'Path to the game data.
    Public DataPath As String

    'Field settings.
    Public FieldBordersSize As Double
    ''' <summary>
    ''' Field colours are Double because DrawField passes them to glColor4d; the ball and bouncer
    ''' colours are Single because they go to glwMaterial.
    ''' </summary>
    Public FieldBordersColorR As Double
    Public FieldBordersColorG As Double
    Public FieldBordersColorB As Double
    Public FieldBordersColorA As Double
    Public FieldOffsetsTop As Double
    Public FieldOffsetsBottom As Double
    Public FieldOffsetsSide As Double
    Public FieldOffsetsBouncer As Double
    Public FieldOffsetsBallX As Double
    Public FieldOffsetsBallY As Double

    'Ball settings.
    Public BallSize As Double
    Public BallSpeed As Double
    Public BallColorR As Single
    Public BallColorG As Single
    Public BallColorB As Single
    Public BallColorA As Single
    Public BallShininess As Single

    'Bouncer settings.
    Public BouncerSize As Double
    Public BouncerSpeed As Double
    Public BouncerColorR As Single
    Public BouncerColorG As Single
    Public BouncerColorB As Single
    Public BouncerColorA As Single
    Public BouncerShininess As Single

    'Level settings.
    Public LevelBallStartAngle As Double
    Public LevelBricksShininess As Single
    Public LevelBricksHeight As Double
    Public LevelBricksDepth As Double
    ''' <summary>
    ''' Sets how many columns the Level grid has and how many tokens of each row string are read.
    ''' </summary>
    Public LevelBricksInRow As Integer
    ''' <summary>
    ''' Derived, not read from the file: the space left between both side offsets and borders, split
    ''' evenly across one row.
    ''' </summary>
    Public LevelBricksWidth As Double
    ''' <summary>
    ''' In degrees, because the radian result of Atan2 is divided by DEG_2_RAD.
    ''' </summary>
    Public LevelBricksDiagAng As Double
    Public LevelBrickTypesCount As Integer
    ''' <summary>
    ''' Indexed by type number minus one, so Brick1 in the file is element 0.
    ''' </summary>
    Public LevelBricks() As BrickType
    Public LevelRowsCount As Integer
    ''' <summary>
    ''' Indexed (row, column), zero-based. Because BrickType is a Structure, each cell holds its own
    ''' copy of a type, and changing a cell leaves LevelBricks untouched.
    ''' </summary>
    Public Level(,) As BrickType

    ''' <summary>
    ''' LoadFiles and LoadLevel share this document, and each Load discards what was loaded before.
    ''' </summary>
    Private MyDoc As New XmlDocument    'The XML document we're reading from.

    'Load the game data.
    Public Sub LoadFiles()
        ' File names are appended directly to DataPath, so it must end in the system's directory
        ' separator ("\" on Windows); under Mono, New Bitmap fails on a path with "\".
        DataPath = Application.StartupPath
        If Not DataPath.EndsWith(IO.Path.DirectorySeparatorChar) Then
            DataPath &= IO.Path.DirectorySeparatorChar
        End If

        Try
            ' With no resolver, the document does not fetch external DTDs or entities while
            ' loading.
            MyDoc.XmlResolver = Nothing
            MyDoc.Load(DataPath & "Data.xml")

            ' A "//" path matches the first node of that name anywhere in the file. The invariant
            ' culture makes "0.5" parse the same under any system locale. A missing node yields
            ' Nothing, so InnerText throws and control goes to the Catch.
            FieldBordersSize = Convert.ToDouble(MyDoc.SelectSingleNode("//Field/Borders/Size").InnerText, Globalization.CultureInfo.InvariantCulture)
            FieldBordersColorR = Convert.ToDouble(MyDoc.SelectSingleNode("//Field/Borders/ColorR").InnerText, Globalization.CultureInfo.InvariantCulture)
            FieldBordersColorG = Convert.ToDouble(MyDoc.SelectSingleNode("//Field/Borders/ColorG").InnerText, Globalization.CultureInfo.InvariantCulture)
            FieldBordersColorB = Convert.ToDouble(MyDoc.SelectSingleNode("//Field/Borders/ColorB").InnerText, Globalization.CultureInfo.InvariantCulture)
            FieldBordersColorA = Convert.ToDouble(MyDoc.SelectSingleNode("//Field/Borders/ColorA").InnerText, Globalization.CultureInfo.InvariantCulture)
            FieldOffsetsTop = Convert.ToDouble(MyDoc.SelectSingleNode("//Field/Offsets/Top").InnerText, Globalization.CultureInfo.InvariantCulture)
            FieldOffsetsBottom = Convert.ToDouble(MyDoc.SelectSingleNode("//Field/Offsets/Bottom").InnerText, Globalization.CultureInfo.InvariantCulture)
            FieldOffsetsSide = Convert.ToDouble(MyDoc.SelectSingleNode("//Field/Offsets/Side").InnerText, Globalization.CultureInfo.InvariantCulture)
            FieldOffsetsBouncer = Convert.ToDouble(MyDoc.SelectSingleNode("//Field/Offsets/Bouncer").InnerText, Globalization.CultureInfo.InvariantCulture)
            FieldOffsetsBallX = Convert.ToDouble(MyDoc.SelectSingleNode("//Field/Offsets/BallX").InnerText, Globalization.CultureInfo.InvariantCulture)
            FieldOffsetsBallY = Convert.ToDouble(MyDoc.SelectSingleNode("//Field/Offsets/BallY").InnerText, Globalization.CultureInfo.InvariantCulture)

            BallSize = Convert.ToDouble(MyDoc.SelectSingleNode("//Ball/Size").InnerText, Globalization.CultureInfo.InvariantCulture)
            BallSpeed = Convert.ToDouble(MyDoc.SelectSingleNode("//Ball/Speed").InnerText, Globalization.CultureInfo.InvariantCulture)
            BallColorR = Convert.ToSingle(MyDoc.SelectSingleNode("//Ball/ColorR").InnerText, Globalization.CultureInfo.InvariantCulture)
            BallColorG = Convert.ToSingle(MyDoc.SelectSingleNode("//Ball/ColorG").InnerText, Globalization.CultureInfo.InvariantCulture)
            BallColorB = Convert.ToSingle(MyDoc.SelectSingleNode("//Ball/ColorB").InnerText, Globalization.CultureInfo.InvariantCulture)
            BallColorA = Convert.ToSingle(MyDoc.SelectSingleNode("//Ball/ColorA").InnerText, Globalization.CultureInfo.InvariantCulture)
            BallShininess = Convert.ToSingle(MyDoc.SelectSingleNode("//Ball/Shininess").InnerText, Globalization.CultureInfo.InvariantCulture)

            BouncerSize = Convert.ToDouble(MyDoc.SelectSingleNode("//Bouncer/Size").InnerText, Globalization.CultureInfo.InvariantCulture)
            BouncerSpeed = Convert.ToDouble(MyDoc.SelectSingleNode("//Bouncer/Speed").InnerText, Globalization.CultureInfo.InvariantCulture)
            BouncerColorR = Convert.ToSingle(MyDoc.SelectSingleNode("//Bouncer/ColorR").InnerText, Globalization.CultureInfo.InvariantCulture)
            BouncerColorG = Convert.ToSingle(MyDoc.SelectSingleNode("//Bouncer/ColorG").InnerText, Globalization.CultureInfo.InvariantCulture)
            BouncerColorB = Convert.ToSingle(MyDoc.SelectSingleNode("//Bouncer/ColorB").InnerText, Globalization.CultureInfo.InvariantCulture)
            BouncerColorA = Convert.ToSingle(MyDoc.SelectSingleNode("//Bouncer/ColorA").InnerText, Globalization.CultureInfo.InvariantCulture)
            BouncerShininess = Convert.ToSingle(MyDoc.SelectSingleNode("//Bouncer/Shininess").InnerText, Globalization.CultureInfo.InvariantCulture)

        Catch e As Exception
            ' DoErrorFatal ends the process, so the partly filled settings are never used.
            DoErrorFatal("Couldn't load data from file: " & DataPath & "Data.xml. The file might not exist, or be corrupt.", "Error loading data")
        End Try
    End Sub

    'Load the given level.
    Public Sub LoadLevel(ByVal LevelName As String)
        Dim Node As XmlNode
        Dim i, j As Integer
        Dim RowData() As String

        Try
            MyDoc.XmlResolver = Nothing
            MyDoc.Load(DataPath & LevelName)

            ' Uses FieldOffsetsSide and FieldBordersSize, so it depends on LoadFiles having run
            ' first.
            LevelBallStartAngle = Convert.ToDouble(MyDoc.SelectSingleNode("//BallStartAngle").InnerText, Globalization.CultureInfo.InvariantCulture)
            LevelBricksShininess = Convert.ToSingle(MyDoc.SelectSingleNode("//BricksShininess").InnerText, Globalization.CultureInfo.InvariantCulture)
            LevelBricksInRow = Convert.ToInt32(MyDoc.SelectSingleNode("//BricksInRow").InnerText)
            LevelBricksHeight = Convert.ToDouble(MyDoc.SelectSingleNode("//BricksHeight").InnerText, Globalization.CultureInfo.InvariantCulture)
            LevelBricksDepth = Convert.ToDouble(MyDoc.SelectSingleNode("//BricksDepth").InnerText, Globalization.CultureInfo.InvariantCulture)
            ' Example: side offset 0.05, border 0.02 and 10 bricks per row give (1 - 0.14) / 10 =
            ' 0.086.
            LevelBricksWidth = (1 - (FieldOffsetsSide + FieldBordersSize) * 2) / LevelBricksInRow
            ' Example: height 0.043 and width 0.086 give atan2 of 0.5, about 26.57 degrees.
            LevelBricksDiagAng = Math.Atan2(LevelBricksHeight, LevelBricksWidth) / DEG_2_RAD

            ' LoadLevelTextures uses this count to decide how many TexN.bmp files to load, so the
            ' level must be loaded before its textures.
            TextureBricksCount = Convert.ToInt32(MyDoc.SelectSingleNode("//TexturesCount").InnerText)

            'Load the brick types.
            LevelBrickTypesCount = Convert.ToInt32(MyDoc.SelectSingleNode("//BrickTypesCount").InnerText)
            ' A count of zero makes an empty array, and the loop below then does not run.
            ReDim LevelBricks(LevelBrickTypesCount - 1)
            For i = 1 To LevelBrickTypesCount
                ' Brick types are elements named Brick1, Brick2 and so on, numbered without gaps
                ' up to the count.
                Node = MyDoc.SelectSingleNode("//Bricks/Brick" & i.ToString.Trim)
                LevelBricks(i - 1).TypeIndex = i
                ' Node("ColorR") returns the first child element with that name; if it is absent,
                ' InnerText throws and the level fails.
                LevelBricks(i - 1).ColorR = Convert.ToSingle(Node("ColorR").InnerText, Globalization.CultureInfo.InvariantCulture)
                LevelBricks(i - 1).ColorG = Convert.ToSingle(Node("ColorG").InnerText, Globalization.CultureInfo.InvariantCulture)
                LevelBricks(i - 1).ColorB = Convert.ToSingle(Node("ColorB").InnerText, Globalization.CultureInfo.InvariantCulture)
                LevelBricks(i - 1).ColorA = Convert.ToSingle(Node("ColorA").InnerText, Globalization.CultureInfo.InvariantCulture)
                LevelBricks(i - 1).Texture = Convert.ToInt32(Node("Texture").InnerText)
                LevelBricks(i - 1).OnHitPoints = Convert.ToInt32(Node("OnHitPoints").InnerText)
                LevelBricks(i - 1).OnDestroyPoints = Convert.ToInt32(Node("OnDestroyPoints").InnerText)
                LevelBricks(i - 1).HitsToDestroy = Convert.ToInt32(Node("HitsToDestroy").InnerText)
                LevelBricks(i - 1).OnDestroyChangeTo = Convert.ToInt32(Node("OnDestroyChangeTo").InnerText)
                ' Any text other than exactly "0", including "1" or " 0", gives True.
                LevelBricks(i - 1).AllowsVictory = Node("AllowsVictory").InnerText <> "0"
            Next

            'Load the rows of bricks.
            LevelRowsCount = Convert.ToInt32(MyDoc.SelectSingleNode("//RowsCount").InnerText)
            ' One row for each Row element, and one column for each brick in a row.
            ReDim Level(LevelRowsCount - 1, LevelBricksInRow - 1)
            ReDim RowData(LevelRowsCount - 1)
            ' Reset here so the count does not carry over from an earlier level.
            BricksLeft = 0
            For i = 1 To LevelRowsCount
                Node = MyDoc.SelectSingleNode("//Rows/Row" & i.ToString.Trim)
                ' Tokens are split on single spaces; an empty token from a double space fails to
                ' convert. Extra tokens past LevelBricksInRow are ignored, and too few throw an
                ' index error.
                RowData = Node.InnerText.Split(" "c)
                For j = 1 To LevelBricksInRow
                    ' Each token is a 1-based brick type number. Example: row "1 2 2 1" fills the
                    ' four cells with copies of LevelBricks(0), (1), (1) and (0).
                    Level(i - 1, j - 1) = LevelBricks(Convert.ToInt32(RowData(j - 1)) - 1)
                    ' Counts only the cells whose type has AllowsVictory False.
                    If Not LevelBricks(Convert.ToInt32(RowData(j - 1)) - 1).AllowsVictory Then
                        BricksLeft += 1
                    End If
                Next
            Next

        Catch e As Exception
            DoErrorFatal("Couldn't load level from file: " & DataPath & LevelName & ". The file might not exist, or be corrupt.", "Error loading level")
        End Try
    End Sub

    'A single brick type.
    Public Structure BrickType
        ''' <summary>
        ''' The 1-based position of this type in the file, matching its BrickN element name and the
        ''' numbers used in row strings.
        ''' </summary>
        Public TypeIndex As Integer
        Public ColorR As Single
        Public ColorG As Single
        Public ColorB As Single
        Public ColorA As Single
        Public Texture As Integer
        Public OnHitPoints As Integer
        Public OnDestroyPoints As Integer
        Public HitsToDestroy As Integer
        Public OnDestroyChangeTo As Integer
        Public AllowsVictory As Boolean
    End Structure

End Module
