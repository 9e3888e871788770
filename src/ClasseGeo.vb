''' <summary>
''' Converts between geographic coordinates on an ellipsoid and an ellipsoidal Mercator grid, and
''' provides helpers for degrees, radians, bearings and degrees-minutes text. SetMercator stores the
''' projection parameters in the private fields. The forward, inverse and distance methods all read
''' those fields, so SetMercator has to be called first. Range(GeoPoint) goes through the function
''' form of GeoToMercator, so its distances are whole-metre grid distances. ReadPRJ returns
''' parameters taken from a .prj file next to a given file, but it does not apply them itself.
''' </summary>
Public Class ClasseGeo

    ''' <summary>
    ''' Ellipsoid eccentricity e. The lines below hold e/2, e², e⁴, e⁶ and e²/(1−e²), and A is the
    ''' semi-major axis in metres.
    ''' </summary>
    Private Const ecc As Double = 0.0818191908426215
    Private Const eccMezzi As Double = ecc / 2.0
    Private Const ecc2 As Double = 0.00669437999014132
    Private Const ecc4 As Double = 0.0000448147234524045
    Private Const ecc6 As Double = 0.000000300006787943493
    Private Const eccs2 As Double = 0.00673949674227644
    Private Const A As Double = 6378137.0
    Private Const pimezzi As Double = Math.PI / 2.0
    Private Const piquarti As Double = Math.PI / 4.0

    ''' <summary>
    ''' Projection state written by SetMercator and read by the conversions. mTrueScaleLatitude is
    ''' kept in radians, while mCentralMeridian stays in degrees.
    ''' </summary>
    Private mLambda0, mK0, mScaleFactor, mTrueScaleLatitude, mCentralMeridian, mFalseEasting, mFalseNorthing As Double

    Public Structure GeoPoint
        Dim Latitude As Double
        Dim Longitude As Double
    End Structure

    Public Structure ProjPoint
        ''' <summary>
        ''' These fields are Integer, so assigning a Double projection result rounds it to whole
        ''' metres, and values outside the Integer range raise an OverflowException.
        ''' </summary>
        Dim X As Integer
        Dim Y As Integer
    End Structure

    Public Structure ProjParameters
        Dim FalseEasting, FalseNorthing, CentralMeridian, StandardParallel As Double
    End Structure

    ''' <summary>
    ''' Parameters are in degrees and metres, and the true-scale latitude is converted to radians
    ''' once here.
    ''' </summary>
    Public Sub SetMercator(ByVal FE As Double, ByVal FN As Double, ByVal TrueScaleLatitude As Double, ByVal CentralMeridian As Double, ByVal ScaleFactor As Double)

        mTrueScaleLatitude = Radianti(TrueScaleLatitude)
        mFalseEasting = FE
        mFalseNorthing = FN
        mCentralMeridian = CentralMeridian
        mScaleFactor = ScaleFactor
        ' Scale at the true-scale latitude, times the scale factor. A zero latitude gives 1, so
        ' the equator keeps the scale factor.
        mK0 = mScaleFactor * IIf(mTrueScaleLatitude = 0, 1, Math.Cos(mTrueScaleLatitude) / Math.Pow(1 - ecc2 * Math.Pow(Math.Sin(mTrueScaleLatitude), 2), 0.5))

    End Sub

    Public Sub GeoToMercator(ByVal Lat As Double, ByVal Lon As Double, ByRef X As Double, ByRef Y As Double)
        Dim eSinLat, latRad, lonRad As Double

        latRad = Radianti(Lat)
        lonRad = Radianti(Lon - mCentralMeridian)

        ' Easting grows linearly with longitude: with mK0 = 1, one degree east of the central
        ' meridian adds A × π/180 ≈ 111319.5 m.
        X = mFalseEasting + A * mK0 * lonRad

        eSinLat = ecc * Math.Sin(latRad)

        ' Ellipsoidal Mercator northing: tan(π/4 + φ/2) is corrected by ((1 − e sinφ)/(1 + e
        ' sinφ))^(e/2) before taking the log. At the equator both factors are 1, so Y = FN. At
        ' ±90° the tangent diverges, so the poles have no finite Y.
        Y = mFalseNorthing + A * mK0 * Math.Log(Math.Tan(piquarti + latRad / 2) * Math.Pow((1 - eSinLat) / (1 + eSinLat), eccMezzi))


    End Sub

    Public Function GeoToMercator(ByVal Coordinates As GeoPoint) As ProjPoint
        Dim eSinLat, latRad, lonRad, k0 As Double
        Dim proj As ProjPoint

        latRad = Radianti(Coordinates.Latitude)
        lonRad = Radianti(Coordinates.Longitude - mCentralMeridian)

        ' Recomputes the same scale as mK0 from the stored fields instead of reading mK0.
        If mTrueScaleLatitude = 0 Then
            k0 = mScaleFactor
        Else
            k0 = mScaleFactor * Math.Cos(mTrueScaleLatitude) / Math.Pow(1 - ecc2 * Math.Pow(Math.Sin(mTrueScaleLatitude), 2), 0.5)
        End If
        ' The result goes into ProjPoint's Integer fields, so it is rounded to whole metres.
        proj.X = mFalseEasting + A * k0 * lonRad

        eSinLat = ecc * Math.Sin(latRad)
        proj.Y = mFalseNorthing + A * k0 * Math.Log(Math.Tan(piquarti + latRad / 2) * Math.Pow((1 - eSinLat) / (1 + eSinLat), eccMezzi))

        Return proj
    End Function


    Public Sub MercatorToGeo(ByVal X As Double, ByVal Y As Double, ByRef Lat As Double, ByRef Lon As Double)
        ' input X,Y in metric coordinates as calculated from latitude, longitude
        ' output Lat, Lon as latitude, longitude in degrees
        Dim t, t0, t1 As Double
        Dim dlam As Double

        ' Inverse of GeoToMercator: the easting offset divided by A·k0 is the longitude difference
        ' in radians.
        dlam = (X - mFalseEasting) / (A * mK0)
        t = Math.Exp((-Y + mFalseNorthing) / (A * mK0))
        ' t0 is the conformal latitude. At Y = FN, t = 1 and t0 = π/2 − π/2 = 0, giving Lat 0.
        t0 = pimezzi - 2 * Math.Atan(t)

        ' A sine series in 2, 4 and 6 times the conformal latitude turns it back into geodetic
        ' latitude without iteration.
        t1 = t0 + 0.003356551 * Math.Sin(2 * t0) + 0.00000657187 * Math.Sin(4 * t0) + 0.0000000176456 * Math.Sin(6 * t0)

        Lat = Gradi(t1)
        Lon = Gradi(dlam) + mCentralMeridian
    End Sub

    Public Function Range(ByVal Coord1 As GeoPoint, ByVal Coord2 As GeoPoint) As Double
        Dim op1, op2 As ProjPoint
        Dim t1 As Double

        ' Both points use the current projection parameters, so the result is a grid distance in
        ' metres, which Mercator stretches away from the true-scale latitude.
        op1 = GeoToMercator(Coord1)
        op2 = GeoToMercator(Coord2)
        t1 = Math.Abs(Math.Sqrt(((op2.X - op1.X) ^ 2 + (op2.Y - op1.Y) ^ 2)))
        Return t1
    End Function

    Public Function Range(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As Integer
        Dim t1 As Integer

        ' The ^ operator works in Double, and the root is rounded on assignment, so (0,0) to (3,4)
        ' gives 5.
        t1 = Math.Abs(Math.Sqrt(((x2 - x1) ^ 2 + (y2 - y1) ^ 2)))
        Return t1
    End Function

    Public Function Radianti(ByVal Gradi As Double) As Double
        'Conversione Gradi -----> Radianti
        Return Gradi * (Math.PI / 180.0)
    End Function

    Public Function Gradi(ByVal Radianti As Double) As Double
        'Conversione Radianti -----> Gradi
        Return Radianti * (180 / Math.PI)
    End Function

    Public Function GradiNautici(ByVal Radianti As Double) As Double
        Dim localGradi As Double
        'Conversione Radianti -----> Gradi Nautici
        localGradi = 90.0 - Radianti * (180 / Math.PI)
        ' Turns an angle counted counterclockwise from east into a bearing clockwise from north.
        ' Results of zero or less get 360 added, so 0 rad gives 90, π/2 gives 360 rather than 0,
        ' and π gives 270.
        Return IIf(localGradi > 0, localGradi, localGradi + 360)
    End Function

    ''' <summary>
    ''' Same mapping in degrees. A Double argument selects the radian overload, so degree values
    ''' must be passed as Single.
    ''' </summary>
    Public Function GradiNautici(ByVal Gradi As Single) As Double
        Dim localGradi As Double
        'Conversione Gradi -----> Gradi Nautici
        localGradi = 90 - Gradi
        Return IIf(localGradi > 0, localGradi, localGradi + 360)
    End Function

    Public Function DDMMToDD(ByVal ddmm As String) As Double
        Dim t_lat, t1 As Double

        ' Val reads the leading number with a point as decimal separator. For "4530.5", t1 =
        ' 45.305, and the fraction 0.305 / 0.6 adds 0.50833, giving 45.50833 degrees.
        t1 = Val(ddmm) * 0.01
        t_lat = Fix(t1) + (t1 - Fix(t1)) / 0.6
        Return t_lat
    End Function

    Public Function DDToDDMM(ByVal Gradi As Double, ByVal Segno As Boolean, ByVal Apici As Boolean, ByVal LeadingZero As Boolean) As String
        Dim t As String
        Dim segn As String

        If Segno Then
            If System.Math.Sign(Gradi) = -1 Then
                segn = "-"
            Else
                segn = ""
            End If
        Else
            segn = ""
        End If

        If Apici Then
            ' Minutes are formatted with eight decimals and then cut to six characters, which
            ' truncates them to three decimals: 45.5083 gives 30.498. Without Segno the sign is
            ' dropped.
            t = segn & Trim(Format(Math.Abs(Fix(Gradi)), "00")) & "°" & Left(Format(Math.Abs(Gradi - Fix(Gradi)) * 60, "0#.00000000"), 6) & "'"
        Else
            t = segn & Trim(Format(Math.Abs(Fix(Gradi)), "00")) & Left(Format(Math.Abs(Gradi - Fix(Gradi)) * 60, "0#.00000000"), 6)
        End If
        ' Format follows the current culture, which may write a comma as the decimal separator.
        t = Replace(t, ",", ".")
        ' Only an unsigned two-digit degree value without the ° symbol puts the point at index 4,
        ' as in 4530.498, which becomes 04530.498.
        If LeadingZero AndAlso t.IndexOf(".") = 4 Then t = "0" & t
        Return t
    End Function

    Public Function ReadPRJ(ByVal filename As String) As ProjParameters
        Dim lenstring As Integer
        Dim prjparams As ProjParameters

        ' A name with no dot gives -1 here, and Left then throws an ArgumentException.
        lenstring = filename.LastIndexOf(".")

        ' For example, roads.shp becomes roads.prj.
        Dim fileprj As String = Left(filename, lenstring) & ".prj"

        Using reader As New System.IO.StreamReader(fileprj)
            Dim s, sNoSquare As String
            Dim arr() As String
            ' Only the first line is read, so the projection text must sit on one line.
            s = reader.ReadLine
            sNoSquare = s.Replace("]", "")

            ' With closing brackets removed, each parameter name and its value become neighbouring
            ' tokens, so the value sits at i + 1.
            arr = sNoSquare.Split(",")

            For i As Integer = 0 To arr.Length - 1
                ' Contains is case-sensitive, so only lowercase parameter names match, and
                ' parameters that are not found stay 0.
                If arr(i).Contains("central_meridian") Then
                    prjparams.CentralMeridian = Double.Parse(arr(i + 1), Globalization.CultureInfo.InvariantCulture)
                End If

                If arr(i).Contains("standard_parallel_1") Then
                    prjparams.StandardParallel = Double.Parse(arr(i + 1), Globalization.CultureInfo.InvariantCulture)
                End If

                If arr(i).Contains("false_easting") Then
                    prjparams.FalseEasting = Double.Parse(arr(i + 1), Globalization.CultureInfo.InvariantCulture)
                End If

                If arr(i).Contains("false_northing") Then
                    prjparams.FalseNorthing = Double.Parse(arr(i + 1), Globalization.CultureInfo.InvariantCulture)
                End If
            Next
        End Using

        Return prjparams

    End Function

End Class
