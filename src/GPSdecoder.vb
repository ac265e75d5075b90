' Decodes a stream of NMEA text from a GPS receiver into position, time and fix fields, guarded by
' a lock on the instance. GPSStream appends each chunk to a buffer and, once both an RMC and a GGA
' sentence with line ends are present, splits them on commas, stores the fields, derives signed
' decimal degrees and local time, sets a done flag, raises GPSDecoded and empties the buffer. The
' read-only properties expose the stored strings or numbers derived from them; GPSunitlat must be
' read before GPSunitlong because it computes both. calcdist gives the great-circle distance in
' feet between two microdegree positions.
Imports System.Globalization

Public Class GPSdecoder
    ''' <summary>
    ''' Status is True when the RMC status field is "A" and False otherwise.
    ''' </summary>
    Public Delegate Sub GPSDecodedEventHandler(ByVal Status As Boolean)
    Public Event GPSDecoded As GPSDecodedEventHandler

    ''' <summary>
    ''' These start as empty strings so the Length checks in the coordinate properties work before
    ''' the first decode; the other string fields stay Nothing until then.
    ''' </summary>
    Private m_Latitude As String = ""
    Private m_Longitude As String = ""
    Private m_UTCTime As String
    Private m_LatitudeHemisphere As String
    Private m_LongitudeHemisphere As String
    Private m_UTCDate As String
    Private m_CourseOverGround As String
    Private m_SpeedOverGround As String
    Private m_LocalTime As String
    Private m_LocalDate As String
    Private m_Status As String
    Private m_DecimalLat As Double
    Private m_DecimalLon As Double
    Private m_DateSeparator As Char
    Private m_Altitude As String
    Private m_NumberOfSatellites As String
    ''' <summary>
    ''' Set to 1 by each completed decode and cleared to 0 when GPSstatus is read.
    ''' </summary>
    Private m_GPSdonestatus As Integer = 0
    ''' <summary>
    ''' Results cached by GPSunitlat, in feet; m_GPSunitlong is only ever updated there.
    ''' </summary>
    Private m_GPSunitlat As Integer = 0
    Private m_GPSunitlong As Integer = 0

    Public ReadOnly Property GPSlatitudedec() As Integer
        Get
            SyncLock Me
                ' Degrees are the first two characters and the rest is minutes, with no hemisphere
                ' sign applied. Example: "4916.450" gives 49 + 16.45/60 = 49.2741667, returned as
                ' 49274167 microdegrees.
                If m_Latitude.Length > 7 And m_Longitude.Length > 8 Then
                    Dim DDegree As String
                    Dim Dminutes As String
                    Dim deg As Double
                    DDegree = Mid(m_Latitude, 1, 2)
                    Dminutes = Mid(m_Latitude, 3, 99)
                    deg = Val(DDegree) + Val(Dminutes) / 60
                    Return CInt(deg * (1000000))
                Else
                    Return 0
                End If
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property GPSlongitudedec() As Integer
        Get
            SyncLock Me
                ' Degrees are the first three characters. Example: "01131.000" gives 11 + 31/60 =
                ' 11.5166667, returned as 11516667.
                If m_Longitude.Length > 8 Then
                    Dim DDegree As String
                    Dim Dminutes As String
                    Dim deg As Double
                    DDegree = Mid(m_Longitude, 1, 3)
                    Dminutes = Mid(m_Longitude, 4, 99)
                    deg = Val(DDegree) + Val(Dminutes) / 60
                    Return CInt(deg * (1000000))
                Else
                    Return 0
                End If
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property GPSunitlat() As Integer
        Get
            SyncLock Me
                If m_Latitude.Length > 7 And m_Longitude.Length > 8 Then
                    Dim DDegree As String
                    Dim Dminutes As String
                    Dim Ddegree2 As String
                    Dim Dminutes2 As String
                    Dim deg As Double
                    DDegree = Mid(m_Latitude, 1, 2)
                    Dminutes = Mid(m_Latitude, 3, 99)
                    deg = Val(DDegree) + Val(Dminutes) / 60
                    ' Feet from the equator: degrees times 69.172 miles per degree times 5280 feet
                    ' per mile. For 49.2741667 degrees that is about 17,996,000, and even 90
                    ' degrees stays near 32.9 million, within Integer range.
                    m_GPSunitlat = CInt(deg * (69.172) * 5280)

                    Ddegree2 = Mid(m_Longitude, 1, 3)
                    Dminutes2 = Mid(m_Longitude, 4, 99)
                    Dim deg2 As Double
                    Dim x1 As Double
                    deg2 = Val(Ddegree2) + Val(Dminutes2) / 60
                    ' A degree of longitude shrinks with the cosine of the latitude, so the
                    ' east-west distance is scaled by cos(lat) times 69.172 miles.
                    Dim y2 As Double = Math.Cos(deg / 180 * Math.PI) * 69.172
                    x1 = deg2 * y2
                    Dim dist As Integer
                    dist = CInt(x1 * (5280))

                    ' South makes the latitude negative and east makes the longitude negative, so
                    ' north and west come out positive.
                    If m_LatitudeHemisphere = "S" Then
                        m_GPSunitlat = (m_GPSunitlat) * -1
                    End If
                    If m_LongitudeHemisphere = "E" Then
                        m_GPSunitlong = (dist) * -1
                    Else
                        m_GPSunitlong = (dist)
                    End If
                Else

                    m_GPSunitlat = 0
                    m_GPSunitlong = 0
                End If
                ' m_GPSunitlong is refreshed only in this getter, so read this property first to
                ' get a matching pair from GPSunitlong.
                Return m_GPSunitlat
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Haversine distance on a sphere of radius 3956 miles, with inputs in microdegrees and the
    ''' result in feet. Example: points 1000 microdegrees (0.001 degree) apart in latitude give 3956
    ''' × 0.0000174533 × 5280 ≈ 364.6, returned as 365.
    ''' </summary>
    Function calcdist(ByVal ilat1 As Integer, ByVal ilong1 As Integer, ByVal ilat2 As Integer, ByVal ilong2 As Integer) As Integer
        Dim dR As Double = 3956
        Dim lat1 As Double
        Dim lon1 As Double
        Dim lat2 As Double
        Dim lon2 As Double
        Dim R As Double = Double.MinValue
        Dim a As Double
        Dim c As Double
        Dim dLat As Double
        Dim dLon As Double

        ' Dividing by a million undoes the microdegree scaling before the conversion to radians.
        lat1 = ilat1 / 1000000
        lat2 = ilat2 / 1000000
        lon1 = ilong1 / 1000000
        lon2 = ilong2 / 1000000

        lat1 = lat1 * (Math.PI / 180)
        lon1 = lon1 * (Math.PI / 180)
        lat2 = lat2 * (Math.PI / 180)
        lon2 = lon2 * (Math.PI / 180)


        dLon = lon2 - lon1
        dLat = lat2 - lat1
        a = (Math.Sin(dLat / 2) ^ 2) + ((Math.Cos(lat1) * Math.Cos(lat2)) * (Math.Sin(dLon / 2) ^ 2))
        ' c is the central angle in radians, so R comes out in miles before the final conversion
        ' to feet.
        c = 2 * Math.Atan2(Math.Sqrt(a), Math.Sqrt(1 - a))
        R = dR * c

        Return CInt(R * 5280)
    End Function

    Public ReadOnly Property GPSunitlong() As Integer
        Get
            SyncLock Me
                ' Returns the value GPSunitlat last computed, not a fresh one.
                Return m_GPSunitlong
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property GPSstatus() As Integer
        Get
            SyncLock Me
                ' Read-and-clear: a caller sees 1 once per decode, and later reads return 0 until
                ' GPSStream completes another pair.
                Dim stat As Integer = m_GPSdonestatus
                m_GPSdonestatus = 0
                Return stat
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property NumberOfSatellites() As String
        Get
            SyncLock Me
                Return m_NumberOfSatellites
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property Altitude() As String
        Get
            SyncLock Me
                Return m_Altitude
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property DecimalLatitude() As Double
        Get
            SyncLock Me
                Return m_DecimalLat
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property DecimalLongitude() As Double
        Get
            SyncLock Me
                Return m_DecimalLon
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property status() As String
        Get
            SyncLock Me
                Return m_Status
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property Latitude() As String
        Get
            SyncLock Me
                Return m_Latitude
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property Longitude() As String
        Get
            SyncLock Me
                Return m_Longitude
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property UTCTime() As String
        Get
            SyncLock Me
                Return m_UTCTime
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property LatitudeHemisphere() As String
        Get
            SyncLock Me
                Return m_LatitudeHemisphere
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property LongitudeHemisphere() As String
        Get
            SyncLock Me
                Return m_LongitudeHemisphere
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property UTCDate() As String
        Get
            SyncLock Me
                Return m_UTCDate
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property CourseOverGround() As String
        Get
            SyncLock Me
                Return m_CourseOverGround
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property SpeedOverGround() As String
        Get
            SyncLock Me
                Return m_SpeedOverGround
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property LocalTime() As String
        Get
            SyncLock Me
                Return m_LocalTime
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property LocalDate() As String
        Get
            SyncLock Me
                Return m_LocalDate
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Accumulates raw chunks between decodes; GPSStream reads and writes it outside the lock.
    ''' </summary>
    Private GPSBuffer As String
    Public Sub GPSStream(ByVal GPSData As String)
        Dim GPGGAString As String
        Dim GPRMCString As String
        Dim Delim1() As Char
        Dim RMCArray() As String
        Dim GGAArray() As String
        Dim UtcTime As DateTime
        Dim UtcDateStr, UtcTimeStr As String

        Delim1 = ",".ToCharArray()
        GPSBuffer += GPSData

        ' Both tags must appear after position 0 and each must have a CR LF somewhere after it;
        ' NMEA sentences start with "$", so a tag normally sits at index 1 or later.
        If GPSBuffer.IndexOf("GPRMC") > 0 AndAlso GPSBuffer.IndexOf(vbCrLf, GPSBuffer.IndexOf("GPRMC")) > 0 AndAlso _
           GPSBuffer.IndexOf("GPGGA") > 0 AndAlso GPSBuffer.IndexOf(vbCrLf, GPSBuffer.IndexOf("GPGGA")) > 0 Then

            ' Splitting from the tag to the end of the buffer puts the tag in element 0 and the
            ' RMC time, status, latitude, N/S, longitude, E/W, speed, course and date in elements
            ' 1 to 9.
            GPRMCString = GPSBuffer.Substring(GPSBuffer.IndexOf("GPRMC"))
            RMCArray = GPRMCString.Split(Delim1)

            SyncLock Me
                m_UTCTime = RMCArray(1)
                m_Status = RMCArray(2)
                m_Latitude = RMCArray(3)
                m_LatitudeHemisphere = RMCArray(4)
                m_Longitude = RMCArray(5)
                m_LongitudeHemisphere = RMCArray(6)
                m_SpeedOverGround = RMCArray(7)
                m_CourseOverGround = RMCArray(8)
                m_UTCDate = RMCArray(9)

                Try
                    ' hhmmss becomes hh:mm:ss, e.g. "123519" becomes "12:35:19"; each step has its
                    ' own empty Catch so a short field does not stop the rest of the decode.
                    UtcTimeStr = m_UTCTime.Substring(0, 2) & ":" & m_UTCTime.Substring(2, 2) & ":" & m_UTCTime.Substring(4, 2)
                Catch ex As Exception
                End Try

                Try
                    ' The ddmmyy field is reordered to 20yy-mm-dd.
                    UtcDateStr = "20" & m_UTCDate.Substring(4, 2) & "-" & m_UTCDate.Substring(2, 2) & "-" & m_UTCDate.Substring(0, 2)
                Catch ex As Exception
                End Try

                Try
                    ' If CDate throws, UtcTime keeps its default DateTime value for the local
                    ' conversions below.
                    UtcTime = CDate(UtcDateStr + " " + UtcTimeStr)
                Catch ex As Exception
                End Try

                Try
                    m_LocalTime = (TimeZone.CurrentTimeZone.ToLocalTime(UtcTime)).ToLongTimeString
                Catch ex As Exception
                End Try

                Try
                    m_LocalDate = (TimeZone.CurrentTimeZone.ToLocalTime(UtcTime)).ToShortDateString
                Catch ex As Exception
                End Try


                Try
                    ' Reading through the Latitude property while holding the lock works because
                    ' Monitor locks are re-entrant on the same thread; degrees are fixed at two
                    ' characters and any parse failure yields 0.
                    m_DecimalLat = CDbl(Latitude.Substring(0, 2)) + CDbl(Latitude.Substring(2)) / 60
                Catch ex As Exception
                    m_DecimalLat = 0
                End Try

                If LatitudeHemisphere = "S" Then m_DecimalLat = -1 * m_DecimalLat

                Dim dotPos As Integer

                ' Degrees are whatever precedes the two minute digits before the dot, so
                ' "01131.000" (dot at index 5) splits into "011" and "31.000", giving 11.5166667;
                ' with no dot, dotPos is -1, Substring throws and the value becomes 0.
                dotPos = Longitude.IndexOf(".")
                Try
                    m_DecimalLon = CDbl(Longitude.Substring(0, dotPos - 2)) + CDbl(Longitude.Substring(dotPos - 2)) / 60
                Catch ex As Exception
                    m_DecimalLon = 0
                End Try

                ' West makes the longitude negative, the opposite of the east-negative sign used
                ' by GPSunitlat.
                If LongitudeHemisphere = "W" Then m_DecimalLon = -1 * m_DecimalLon

                ' In the GGA sentence element 7 is the satellite count and element 9 the altitude;
                ' this split also runs to the end of the buffer.
                GPGGAString = GPSBuffer.Substring(GPSBuffer.IndexOf("GPGGA"))
                GGAArray = GPGGAString.Split(Delim1)


                m_NumberOfSatellites = GGAArray(7)
                m_Altitude = GGAArray(9)
                m_GPSdonestatus = 1
            End SyncLock

            ' Status "A" marks a valid RMC fix; the event is raised after the lock has been
            ' released.
            If m_Status = "A" Then
                'success GPS data received
                RaiseEvent GPSDecoded(True)
            Else
                'bad data
                RaiseEvent GPSDecoded(False)
            End If
            ' Clearing the buffer also discards any partial sentence after the decoded pair, so
            ' the next decode waits for a fresh RMC and GGA.
            GPSBuffer = ""
        Else
            ' Caps growth while no complete pair has arrived: above 3000 characters, only the
            ' last 2000 are kept.
            If GPSBuffer.Length() > 3000 Then
                GPSBuffer = Right(GPSBuffer, 2000)
            End If
        End If
    End Sub


    Public Sub New()
        Dim ci As CultureInfo
        ci = CultureInfo.CurrentCulture
        ' CChar keeps only the first character of the culture's date separator string.
        m_DateSeparator = CChar(ci.DateTimeFormat.DateSeparator)
    End Sub
End Class
