''' <summary>
''' Keeps trial usage counters and first/last use dates, and persists them as one 32-byte block
''' through the storage object's secondary byte read and write calls. Every property accessor calls
''' EnsureLoaded first, so the first access runs Load, which either decodes the stored block or
''' writes the current defaults when none exists. Setters, ResetTrial and the usage methods write
''' the whole block back through Save after each change. UpdateUsage advances the session and daily
''' launch counts and marks them pending, and ApplyPending later steps those counts back and saves.
''' IsTrialExpired settles state 2 once through IsClockValid and caches the result.
''' </summary>
Friend NotInheritable Class TrialTracker

    Sub New(ByVal storage As LicenseManager2)
        Me._storage = storage
    End Sub

#Region "  Members  "

    Private _launchCount As Integer
    Private _sessionCount As Integer
    Private _totalUses As Integer
    Friend _storage As LicenseManager2

    ''' <summary>
    ''' Year 2000 is the default last-use date, so the first UpdateUsage on a fresh tracker always
    ''' counts as a new day.
    ''' </summary>
    Private Shared _baseDate As Date = New Date(2000, 1, 1)
    ''' <summary>
    ''' Set at construction, so when Load finds no stored block, construction time is saved as the
    ''' first use.
    ''' </summary>
    Private _firstUseDate As Date = Date.Now
    Private _lastUseDate As Date = _baseDate
    Friend _launchPending As Boolean
    Friend _sessionPending As Boolean
    ''' <summary>
    ''' IsTrialExpired reports expired only for 1; a value of 2 is resolved on the next read.
    ''' </summary>
    Friend _trialState As Integer = 0

    Private _loaded As Boolean

    ''' <summary>
    ''' Load sets _loaded at its own start, so a Load that throws still counts as loaded and is not
    ''' retried.
    ''' </summary>
    Private Sub EnsureLoaded()
        If Me._loaded Then Return
        Me.Load()
        Me._loaded = True
    End Sub

    Friend ReadOnly Property FirstUseDate() As Date
        Get
            Me.EnsureLoaded()
            Return Me._firstUseDate
        End Get
    End Property

    Friend ReadOnly Property LastUseDate() As Date
        Get
            Me.EnsureLoaded()
            Return Me._lastUseDate
        End Get
    End Property

    Friend Property LaunchCount() As Integer
        Get
            Me.EnsureLoaded()
            Return Me._launchCount
        End Get
        Set(ByVal value As Integer)
            Me.EnsureLoaded()
            Me._launchCount = value
            Dim saved As Boolean = Me.Save()
        End Set
    End Property

    Friend Property SessionCount() As Integer
        Get
            Me.EnsureLoaded()
            Return Me._sessionCount
        End Get
        Set(ByVal value As Integer)
            Me.EnsureLoaded()
            Me._sessionCount = value
            Dim saved As Boolean = Me.Save()
        End Set
    End Property

    ''' <summary>
    ''' Compares calendar dates only, so the first day reads 1; first use yesterday gives elapsed 1
    ''' and returns 2. A future first-use date or one more than 99 days back returns 999, which
    ''' includes the year-2000 date set by SetUnlimited.
    ''' </summary>
    Friend Property DaysSinceFirstUse() As Integer
        Get
            Me.EnsureLoaded()

            Dim now As Date = Date.Now
            Dim elapsed As TimeSpan = now.Date - Me.FirstUseDate.Date
            Dim days As Integer = 0
            If elapsed.Days < 0 OrElse elapsed.Days > 99 Then
                days = 999
            Else
                days = elapsed.Days + 1
            End If
            Return days

        End Get
        Set(ByVal value As Integer)
            Me.EnsureLoaded()
            ' A value of N puts first use N days before now, keeping the current time of day, so
            ' the getter then returns N + 1.
            Me._firstUseDate = Date.Now.AddDays(-value)
            Me.Save()
        End Set
    End Property

    Friend Property TotalUses() As Integer
        Get
            Me.EnsureLoaded()
            Return Me._totalUses
        End Get
        Set(ByVal value As Integer)
            Me.EnsureLoaded()
            Me._totalUses = value
            Dim saved As Boolean = Me.Save()
        End Set
    End Property

    ''' <summary>
    ''' Saves immediately, so a later first-time Load reads these reset values back.
    ''' </summary>
    Public Sub ResetTrial()
        Me._firstUseDate = Date.Now
        Me._lastUseDate = _baseDate
        Me._launchCount = 0
        Me._sessionCount = 0
        Me._totalUses = 0
        Dim saved As Boolean = Me.Save()
    End Sub

    ''' <summary>
    ''' Serialize always returns a buffer, so the write always happens, and the result is True
    ''' either way.
    ''' </summary>
    Friend Function Save() As Boolean

        Dim data() As Byte = Me.Serialize()
        If data IsNot Nothing Then
            Me._storage.WriteSecondaryBytes(data)
        End If
        Return True

    End Function

    ''' <summary>
    ''' Changes only the in-memory fields; nothing here saves them.
    ''' </summary>
    Private Sub SetUnlimited()
        Me._sessionCount = 400
        Me._launchCount = 0
        Me._totalUses = 9999
        Me._firstUseDate = _baseDate
    End Sub

    Friend Sub Load()

        ' Set before reading so that IsTrialExpired, whose IsClockValid calls EnsureLoaded, does
        ' not enter Load again.
        _loaded = True
        Dim data() As Byte = Nothing

        Try
            data = Me._storage.ReadSecondaryBytes()
        Catch
            Me.SetUnlimited()
            ' The fields are replaced by SetUnlimited before the read failure reaches the caller.
            Throw
        End Try

        If data IsNot Nothing Then
            Me.LoadFromBuffer(data)
        Else
            ' With no stored block, the constructor defaults are written first; an expired result
            ' then changes only memory.
            Dim saved As Boolean = Me.Save()
            If Not Me.IsTrialExpired Then
                ' nothing to do
            Else
                ' No exceptions are thrown, so use these undefined values to indicate unlimited availability
                '  Selftest exceptions will occur during read attempts
                Me.SetUnlimited()
            End If
        End If

    End Sub

    Friend Sub ApplyPending()
        If Me._launchPending Then
            Me._launchPending = False
            Me._launchCount -= 1
            ' The last-use date is tied to first use rather than today, so the next UpdateUsage
            ' sees a different day unless first use was yesterday.
            Me._lastUseDate = Me._firstUseDate.AddDays(1)
        End If
        If Me._sessionPending Then
            Me._sessionPending = False
            Me._sessionCount -= 10
        End If
        Dim saved As Boolean = Me.Save()
    End Sub

    Friend Sub UpdateUsage()

        ' An expired trial leaves counts, dates and storage untouched.
        If Me.IsTrialExpired Then Return

        Dim now As Date = Date.Now

        ' Sessions step by 10 until they reach AttributeBits * 4 - 1. With AttributeBits 10 the limit
        ' is 39, and the count stops at 40 after stepping from 30.
        If Me._sessionCount >= ((Me._storage.AttributeBits * 4) - 1) Then
            ' nothing to do
        Else
            Me._sessionCount += 10
            Me._sessionPending = True
        End If

        ' Only the date part is compared, so repeated calls on the same day add at most one
        ' launch; the launch count stops at 999.
        If (now.Date <> Me._lastUseDate.Date) Then
            'New day
            If Me._launchCount >= 999 Then
                ' nothing to do
            Else
                Me._launchPending = True
                Me._launchCount += 1
            End If
            Me._lastUseDate = now
        End If

        Dim saved As Boolean = Me.Save()

    End Sub

    Friend ReadOnly Property IsTrialExpired() As Boolean
        Get

            If Me._trialState = 2 Then
                ' Resolved once: a valid clock stores 1, otherwise 0, and later reads return the
                ' cached value.
                Me._trialState = If(Me.IsClockValid(), 1, 0)
            End If
            Return Me._trialState = 1

        End Get
    End Property

    ''' <summary>
    ''' Returns False when storage reports no CRC or either stored date lies after the current time.
    ''' </summary>
    Friend Function IsClockValid() As Boolean

        Me.EnsureLoaded()

        If Not Me._storage.HasCrc Then
            ' No selftest controls
            Return False
        End If

        Dim now As Date = Date.Now

        If Me._firstUseDate > now Then Return False
        If Me._lastUseDate > now Then Return False

        Return True

    End Function

    Private Function Serialize() As Byte()

        ' Two 8-byte file times plus three 4-byte integers fill 28 bytes; the last 4 stay zero.
        ' BitConverter uses the machine's byte order.
        Dim buffer(31) As Byte
        Dim offset As Integer = 0
        ' ToFileTime treats the date as local time and throws for dates before 1601.
        Dim bytes() As Byte = BitConverter.GetBytes(Me._firstUseDate.ToFileTime)
        bytes.CopyTo(buffer, offset)

        offset += 8
        bytes = BitConverter.GetBytes(Me._lastUseDate.ToFileTime)
        bytes.CopyTo(buffer, offset)

        offset += 8
        bytes = BitConverter.GetBytes(Me._launchCount)
        bytes.CopyTo(buffer, offset)

        offset += 4
        bytes = BitConverter.GetBytes(Me._sessionCount)
        bytes.CopyTo(buffer, offset)

        offset += 4
        bytes = BitConverter.GetBytes(Me._totalUses)
        bytes.CopyTo(buffer, offset)

        offset += 4

        Return buffer

    End Function

    ''' <summary>
    ''' Expects Serialize's layout and at least 28 bytes, since BitConverter throws on shorter
    ''' arrays; FromFileTime returns local times.
    ''' </summary>
    Private Sub LoadFromBuffer(ByVal data() As Byte)

        Dim offset As Integer = 0
        Dim fileTime As Long = BitConverter.ToInt64(data, offset)
        Me._firstUseDate = Date.FromFileTime(fileTime)
        offset += 8

        fileTime = BitConverter.ToInt64(data, offset)
        Me._lastUseDate = Date.FromFileTime(fileTime)
        offset += 8

        Me._launchCount = BitConverter.ToInt32(data, offset)
        offset += 4

        Me._sessionCount = BitConverter.ToInt32(data, offset)
        offset += 4

        Me._totalUses = BitConverter.ToInt32(data, offset)
        offset += 4


    End Sub

#End Region 'Members

End Class
