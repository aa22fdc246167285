''' <summary>
''' Computes destination points on an ellipsoid from a start point, azimuth and distance, and builds
''' a space-separated list of longitude, latitude and height triples fanning across an angular
''' sector. getcoordslist chooses the radius, heights and sector width from its arguments or the
''' public defaults and flags, then calls Computation once per azimuth. Computation passes its state
''' through class fields: getellipseparameter must set the constants before computerw reads e, and
''' B1 must already be in radians.
''' </summary>
Public Class CoordinateSolver
    Const Pi As Double = 3.1415926535898
    Dim a, b, C, alpha, e, e2, w, V, B1, L1, B2, L2, S, A1, A2 As Double
    Dim ellipsetype As Integer
    Public flag_a, flag_r, flag_b, flag_d, flag_endhigh As Boolean
    Public hh0, rr0, bb0, dd0, hhee0 As Double
    Dim col_lon, col_lat, col_radius, col_high, col_direct, col_theta, col_cellname As Double
    Dim col_downtile As Double
    Dim informationtext As String

    ''' <summary>
    ''' Sets a and b as semi-axes, e as first eccentricity, e2 as second eccentricity, C as a²/b and
    ''' alpha as flattening.
    ''' </summary>
    Private Sub getellipseparameter()
        a = 6378245.0#
        b = 6356752.3142
        C = a ^ 2 / b
        alpha = (a - b) / a
        e = Math.Sqrt(a ^ 2 - b ^ 2) / a
        e2 = Math.Sqrt(a ^ 2 - b ^ 2) / b
    End Sub

    ''' <summary>
    ''' w = √(1 − e²·sin²B1) scales the latitude into the reduced latitude, so B1 must be in radians
    ''' and e must already be set.
    ''' </summary>
    Public Sub computerw()
        w = Math.Sqrt(1.0# - e ^ 2 * Math.Sin(B1) ^ 2)
        V = w * (a / b)
    End Sub

    ''' <summary>
    ''' Takes degrees and returns "longitude,latitude" in degrees; invariant culture keeps '.' as
    ''' the decimal mark, so the commas stay unambiguous. A2 is left in the field as the reverse
    ''' azimuth.
    ''' </summary>
    Public Function Computation(ByVal STARTLAT As Double, _
                                ByVal STARTLONG As Double, _
                                ByVal ANGLE1 As Double, _
                                ByVal DISTANCE As Double) As String
        B1 = STARTLAT  'input is degree
        L1 = STARTLONG
        A1 = ANGLE1
        S = DISTANCE
        Call getellipseparameter()
        Dim m0, m2, m4 As Double
        Dim sin_u2, der_L As Double
        ' On the equator heading due east or west, the line stays on the equator, so longitude
        ' changes by S/a radians; S = 111319.5 at A1 = 90 adds about 1 degree.
        If B1 = 0 And (A1 = 90 Or A1 = 270) Then
            If A1 = 90 Then
                A2 = 270
                B2 = 0
                L2 = L1 + S / a * 180 / Pi
                Computation = L2.ToString(CultureInfo.InvariantCulture) & "," & B2.ToString(CultureInfo.InvariantCulture)
            End If
            If A1 = 270 Then
                A2 = 90
                B2 = 0
                L2 = L1 - S / a * 180 / Pi
                Computation = L2.ToString(CultureInfo.InvariantCulture) & "," & B2.ToString(CultureInfo.InvariantCulture)
            End If
        Else
            ' The fields are overwritten in radians, which is why each call reloads them from the
            ' arguments first.
            B1 = rad(B1)
            L1 = rad(L1)
            A1 = rad(A1)
            computerw()
            '求解基本参数
            Dim e2_u As Double

            Dim tan_sigma1, sin_A0, cos_2sigma1, sin_2sigma1, cos_A0_squared, alpha_coef, beta_coef, sigma0, cos_2sigma1_2sigma0 As Double
            Dim sin_u1, cos_u1, sigma, lambda As Double

            ' These are the sine and cosine of the reduced latitude u1 on the auxiliary sphere.
            sin_u1 = (Math.Sin(B1) * Math.Sqrt(1 - e * e)) / w
            cos_u1 = Math.Cos(B1) / w
            ' The product cos u1·sin A1 stays constant along the geodesic: it is sin A0, where A0 is the
            ' azimuth at which the line crosses the equator.
            sin_A0 = cos_u1 * Math.Sin(A1)
            tan_sigma1 = sin_u1 / (cos_u1 * Math.Cos(A1))
            ' These are the double-angle forms of t = tan σ1 = sin u1/(cos u1·cos A1), which is 0 on
            ' the equator: sin = 2t/(1+t²) and cos = (1−t²)/(1+t²). For t = 1 they give 1 and 0.
            sin_2sigma1 = 2 * tan_sigma1 / (tan_sigma1 ^ 2 + 1)
            cos_2sigma1 = (1 - tan_sigma1 ^ 2) / (tan_sigma1 ^ 2 + 1)

            cos_A0_squared = 1 - sin_A0 ^ 2

            ' e2 is the second eccentricity here but is overwritten with e squared further down,
            ' so it is set again on every call.
            e2 = Math.Sqrt(a ^ 2 - b ^ 2) / b
            e2_u = e2 * e2 * cos_A0_squared

            ' These series coefficients relate the distance S to the arc σ on the auxiliary
            ' sphere, expanded in e'²·cos²A0.
            m0 = b * (1 + e2_u / 4 - 3 * e2_u * e2_u / 64 + 5 * e2_u * e2_u * e2_u / 256)
            m2 = b * (e2_u / 8 - e2_u * e2_u / 32 + 15 * e2_u * e2_u * e2_u / 1024)
            m4 = b * (e2_u * e2_u / 128 - 3 * e2_u * e2_u * e2_u / 512)

            e2 = e * e
            alpha_coef = e2 / 2 + e2 * e2 / 8 + e2 * e2 * e2 / 16 - (e2 * e2 / 16 + e2 * e2 * e2 / 16) * cos_A0_squared + 3 * e2 * e2 * e2 / 128 * cos_A0_squared * cos_A0_squared
            beta_coef = (e2 * e2 / 32 + e2 * e2 * e2 / 32) * cos_A0_squared - e2 * e2 * e2 / 64 * cos_A0_squared * cos_A0_squared
            ' σ0 is a first estimate that removes the periodic terms at the start point; the
            ' angle-addition lines then give 2σ1 + 2σ0 for a single refinement of σ.
            sigma0 = (S - (m2 + m4 * cos_2sigma1) * sin_2sigma1) / m0


            Dim sin_2sigma1_2sigma0 As Double
            sin_2sigma1_2sigma0 = sin_2sigma1 * Math.Cos(2 * sigma0) + cos_2sigma1 * Math.Sin(2 * sigma0)
            cos_2sigma1_2sigma0 = cos_2sigma1 * Math.Cos(2 * sigma0) - sin_2sigma1 * Math.Sin(2 * sigma0)
            sigma = sigma0 + (m2 + 5 * m4 * cos_2sigma1_2sigma0) * sin_2sigma1_2sigma0 / m0
            ' der_L is the correction between the spherical longitude difference λ and the
            ' ellipsoidal one, and it is subtracted later.
            der_L = (alpha_coef * sigma + beta_coef * (sin_2sigma1_2sigma0 - sin_2sigma1)) * sin_A0

            sin_u2 = sin_u1 * Math.Cos(sigma) + cos_u1 * Math.Cos(A1) * Math.Sin(sigma)
            ' Converts u2 back to geodetic latitude through tan B2 = sin u2 / (√(1 − e²)·cos u2).
            B2 = Math.Atan(sin_u2 / (Math.Sqrt(1 - e * e) * Math.Sqrt(1 - sin_u2 * sin_u2))) * 180 / Pi
            lambda = Math.Atan(Math.Sin(A1) * Math.Sin(sigma) / (cos_u1 * Math.Cos(sigma) - sin_u1 * Math.Sin(sigma) * Math.Cos(A1))) * 180 / Pi
            ' Atan only gives −90..90, so the quadrant comes from the sign of sin A1 and of the
            ' ratio; with sin A1 > 0 and a negative ratio, an Atan of −60 becomes 120.
            If Math.Sin(A1) > 0 Then
                If Math.Sin(A1) * Math.Sin(sigma) / (cos_u1 * Math.Cos(sigma) - sin_u1 * Math.Sin(sigma) * Math.Cos(A1)) > 0 Then
                    lambda = Math.Abs(lambda)
                Else
                    lambda = 180 - Math.Abs(lambda)
                End If
            Else
                If Math.Sin(A1) * Math.Sin(sigma) / (cos_u1 * Math.Cos(sigma) - sin_u1 * Math.Sin(sigma) * Math.Cos(A1)) > 0 Then
                    lambda = Math.Abs(lambda) - 180
                Else
                    lambda = -Math.Abs(lambda)
                End If
            End If

            L2 = L1 * 180 / Pi + lambda - der_L * 180 / Pi

            ' Reverse azimuth at the end point; eastward starts land in 180..360, so a positive
            ' ratio with an Atan of 30 gives 210.
            A2 = Math.Atan(cos_u1 * Math.Sin(A1) / (cos_u1 * Math.Cos(sigma) * Math.Cos(A1) - sin_u1 * Math.Sin(sigma))) * 180 / Pi
            If Math.Sin(A1) > 0 Then
                If cos_u1 * Math.Sin(A1) / (cos_u1 * Math.Cos(sigma) * Math.Cos(A1) - sin_u1 * Math.Sin(sigma)) > 0 Then
                    A2 = 180 + Math.Abs(A2)
                Else
                    A2 = 360 - Math.Abs(A2)
                End If
            Else
                If cos_u1 * Math.Sin(A1) / (cos_u1 * Math.Cos(sigma) * Math.Cos(A1) - sin_u1 * Math.Sin(sigma)) > 0 Then
                    A2 = Math.Abs(A2)
                Else
                    A2 = 180 - Math.Abs(A2)
                End If
            End If
            Computation = L2.ToString(CultureInfo.InvariantCulture) & "," & B2.ToString(CultureInfo.InvariantCulture)
        End If
    End Function
    Private Function rad(ByVal angle_d As Double) As Double
        rad = angle_d * Pi / 180
    End Function

    ''' <summary>
    ''' x is the longitude and y the latitude, as the swapped order in the Computation call shows. A
    ''' set flag forces the public default, and otherwise a zero argument falls back to that
    ''' default.
    ''' </summary>
    Public Function getcoordslist(ByVal x As Double, ByVal y As Double, ByVal h As Double, ByVal r As Double, ByVal ang As Double, ByVal theta As Double, ByVal downtile As Double, ByVal h_end As Double) As String
        Const supportpointnumber As Integer = 50
        Dim delta_theta As Double
        Dim temp_value As String
        Dim temp_x As Integer
        Dim temp_radius As Double
        Dim temp_theta, temp_high As Double
        If flag_a Then
            temp_high = hh0
        Else
            If h = 0 Then
                temp_high = hh0
            Else
                temp_high = h
            End If
        End If
        Dim temp_ee_high As Double
        If flag_endhigh Then
            temp_ee_high = hhee0
        Else
            If h_end = 0 Then
                temp_ee_high = hhee0
            Else
                temp_ee_high = h_end
            End If
        End If
        If flag_r Then
            temp_radius = rr0
        Else
            If r = 0 Then
                temp_radius = rr0
            Else
                temp_radius = r
            End If
        End If
        ' A nonzero downtilt overrides both r and rr0: a height of 30 with a downtilt of 6 gives
        ' 30/tan 6° ≈ 285.4.
        If downtile <> 0 Then
            temp_radius = temp_high / Math.Tan(downtile * Pi / 180)
        End If
        ' Even when flag_b is set, a theta of exactly 360 still passes through, so a full circle
        ' can be requested.
        If flag_b Then
            If theta <> 360 Then
                temp_theta = bb0
            Else
                temp_theta = 360
            End If
        Else
            If theta = 0 Then
                temp_theta = bb0
            Else
                temp_theta = theta
            End If
        End If

        ' The loop runs from −25 to 25, giving 51 points at steps of θ/50 and centred on ang; θ =
        ' 60 gives steps of 1.2° from ang−30 to ang+30.
        delta_theta = temp_theta / supportpointnumber
        temp_value = ""

        For temp_x = -supportpointnumber / 2 To supportpointnumber / 2

            ' Each entry is "lon,lat,height" followed by a space, so the result ends with a
            ' trailing space.
            temp_value = temp_value & Computation(y, x, ang + delta_theta * temp_x, temp_radius) & "," & temp_ee_high.ToString(CultureInfo.InvariantCulture) & " "
        Next
        getcoordslist = temp_value
    End Function
End Class
