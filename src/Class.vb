''' <summary>
''' Represents an EPC whose scheme is undefined.
''' </summary>
<CLSCompliant(False)> _
Friend NotInheritable Class UndefinedEpc
    Inherits EpcTag
    Implements IComparable(Of UndefinedEpc), IEquatable(Of UndefinedEpc)

    ''' <summary>
    ''' The label of this EPC type.
    ''' </summary>
    Public Const UndefinedLabel As String = "Undefined"

    ''' <summary>
    ''' Constructs a new undefined EPC with the given partition and filter value.
    ''' </summary>
    ''' <param name="partitionValue">the partition of this instance</param>
    ''' <param name="filterValue">the filter value</param>
    ''' <exception cref="ArgumentException">thrown when the filter value is one of the known values</exception>
    Public Sub New(ByVal partitionValue As Int32, ByVal filterValue As Byte)
        MyBase.New(partitionValue, filterValue)
        ' A filter value that PacketFactory recognizes is rejected, so a known type cannot be
        ' built as an undefined EPC. The exception message names the recognized type.
        If PacketFactory.IsKnown(filterValue) Then
            Dim message As String = String.Format(StringResources.ReadString(32402), filterValue, PacketFactory.GetName(filterValue))
            Throw New System.ArgumentException(message, StringResources.ReadString(5284))
        End If
    End Sub

    ''' <summary>
    ''' Constructs a new undefined EPC from its bit length and word array.
    ''' </summary>
    ''' <param name="bitLength">the EPC bit length</param>
    ''' <param name="words">the EPC word array</param>
    Protected Friend Sub New(ByVal bitLength As UInt16, ByVal words() As UInt16)
        ' The partition is derived from the PC length of bitLength times a fixed factor. This
        ' path, like the one below, does not run the known-filter check.
        Me.New(TagBits.GetPcLength(bitLength) * EmbeddedData.ReadInt32(15800), bitLength, words)
    End Sub

    ''' <summary>
    ''' Constructs a new undefined EPC from its partition, bit length and word array.
    ''' </summary>
    ''' <param name="partitionValue">the partition of this instance</param>
    ''' <param name="bitLength">the EPC bit length</param>
    ''' <param name="words">the EPC word array</param>
    Protected Friend Sub New(ByVal partitionValue As Integer, ByVal bitLength As UInt16, ByVal words() As UInt16)
        ' Only SetParts runs here. Neither the filter check nor any partition check applies to
        ' EPCs built from words.
        SetParts(partitionValue, bitLength, words)
    End Sub

    #Region "Public Methods"

    Public Overrides Function GetBody() As String
        Return Nothing
    End Function

    Public Overrides Function GetTagPattern() As String
        Return Nothing
    End Function

    #End Region

    #Region "IComparable(Of T) Implementation"

    ''' <summary>
    ''' Compares the current instance with another object.
    ''' </summary>
    ''' <param name="obj">The object to compare with this instance.</param>
    ''' <returns>A value that indicates the relative order of the objects being compared.</returns>
    Public Function CompareTo8(ByVal obj As Object) As Integer
        ' TryCast gives Nothing for any object that is not an EpcTag2, and that Nothing is passed
        ' on to Compare.
        Return Compare(Me, TryCast(obj, EpcTag2))
    End Function

    ''' <summary>
    ''' Compares the current instance with another object of the same type.
    ''' </summary>
    ''' <param name="other">The object to compare with this instance.</param>
    ''' <returns>A value that indicates the relative order of the objects being compared.</returns>
    Public Overloads Function CompareTo(ByVal other As UndefinedEpc) As Integer Implements IComparable(Of UndefinedEpc).CompareTo
        Return Compare(Me, other)
    End Function

    ''' <summary>
    ''' Indicates whether the current instance is equal to another object of the same type.
    ''' </summary>
    ''' <param name="other">An object to compare with this instance.</param>
    ''' <returns>true if the current instance is equal to the other parameter; otherwise, false.</returns>
    Public Overloads Function Equals(ByVal other As UndefinedEpc) As Boolean Implements IEquatable(Of UndefinedEpc).Equals
        ' Equality is defined through Compare, so equal instances never sort apart.
        Return Compare(Me, other) = EmbeddedData.ReadInt32(15796)
    End Function

    ''' <summary>
    ''' Compares two EPC instances.
    ''' </summary>
    ''' <param name="left">The first instance to compare.</param>
    ''' <param name="right">The instance to which the first instance will be compared.</param>
    ''' <returns>Less than zero, zero or greater than zero as <paramref name="left"/> is less than, equal to or greater than <paramref name="right"/>.</returns>
    Public Overloads Shared Function Compare(ByVal left As EpcTag2, ByVal right As EpcTag2) As Integer
        ' Both parameters are EpcTag2, so this compares across EPC classes and not only against
        ' other undefined EPCs.
        Return BitVector3.Compare(left, right)
    End Function

    #End Region

    #Region "Protected & Private Methods"

    Protected Overrides ReadOnly Property SchemeName() As String
        Get
            Return StringResources.ReadString(26527)
        End Get
    End Property

    Protected Overrides ReadOnly Property TagUriBody() As String
        Get
            Return Nothing
        End Get
    End Property

    Protected Overrides ReadOnly Property IdUriBody() As String
        Get
            Return Nothing
        End Get
    End Property

    #End Region

End Class


''' <summary>
''' Represents an unprogrammed EPC.
''' </summary>
<CLSCompliant(False)> _
Friend NotInheritable Class UnprogrammedEpc
    Inherits EpcTag
    Implements IComparable(Of UnprogrammedEpc), IEquatable(Of UnprogrammedEpc)

    Public Const UnprogrammedValue As Byte = &H0UI

    ''' <summary>
    ''' The label of this EPC type.
    ''' </summary>
    Public Const UnprogrammedLabel As String = "Unprogrammed EPC"

    ''' <summary>
    ''' Constructs a new unprogrammed EPC with the given partition.
    ''' </summary>
    ''' <param name="partitionValue">The partition of this instance.</param>
    ''' <exception cref="ArgumentOutOfRangeException">thrown when the partition is out of the allowed range</exception>
    Public Sub New(ByVal partitionValue As Int32)
        ' The base constructor always receives the same fixed filter byte. The range check below
        ' runs only after the base has taken the partition.
        MyBase.New(partitionValue, CByte(EmbeddedData.ReadInt32(15808)))
        If partitionValue < EmbeddedData.ReadInt32(15812) OrElse EmbeddedData.ReadInt32(15816) < partitionValue Then
            Dim format As String = StringResources.ReadString(23798)
            Dim message As String
            ' The size of args and the indexes written below must agree with the placeholders in
            ' the format string. A placeholder past the end of args makes String.Format throw a
            ' FormatException.
            Dim args As Object() = New Object(EmbeddedData.ReadInt32(15820) - 1) {}
            args(EmbeddedData.ReadInt32(15824)) = StringResources.ReadString(23873)
            args(EmbeddedData.ReadInt32(15828)) = partitionValue
            args(EmbeddedData.ReadInt32(15832)) = EmbeddedData.ReadInt32(15836)
            args(EmbeddedData.ReadInt32(15840)) = EmbeddedData.ReadInt32(15844)
            message = String.Format(format, args)
            ' The first argument is the parameter name, and it uses the same resource as the first
            ' format argument.
            Throw New System.ArgumentOutOfRangeException(StringResources.ReadString(23873), message)
        End If
    End Sub

    ''' <summary>
    ''' Constructs a new unprogrammed EPC from its bit length and word array.
    ''' </summary>
    ''' <param name="bitLength">the EPC bit length</param>
    ''' <param name="words">the EPC word array</param>
    Protected Friend Sub New(ByVal bitLength As UInt16, ByVal words() As UInt16)
        ' The partition is derived the same way as in UndefinedEpc, but with its own factor. No
        ' range check is made on this path.
        Me.New(TagBits.GetPcLength(bitLength) * EmbeddedData.ReadInt32(15848), bitLength, words)
    End Sub

    ''' <summary>
    ''' Constructs a new unprogrammed EPC from its partition, bit length and word array.
    ''' </summary>
    ''' <param name="partitionValue">The partition of this instance.</param>
    ''' <param name="bitLength">the EPC bit length</param>
    ''' <param name="words">the EPC word array</param>
    Protected Friend Sub New(ByVal partitionValue As Int32, ByVal bitLength As UInt16, ByVal words() As UInt16)
        ' Unlike UndefinedEpc, this path passes SetParts an explicit filter byte, so EPCs built
        ' from words always carry that filter.
        SetParts(partitionValue, bitLength, words, CByte(EmbeddedData.ReadInt32(15852)))
    End Sub

    #Region "Public Methods"

    Public Overrides Function GetBody() As String
        Return Nothing
    End Function

    Public Overrides Function GetTagPattern() As String
        Return Nothing
    End Function

    #End Region

    #Region "IComparable(Of T) Implementation"

    ''' <summary>
    ''' Compares the current instance with another object.
    ''' </summary>
    ''' <param name="obj">The object to compare with this instance.</param>
    ''' <returns>A value that indicates the relative order of the objects being compared.</returns>
    Public Function CompareTo15(ByVal obj As Object) As Integer
        Return Compare(Me, TryCast(obj, EpcTag2))
    End Function

    ''' <summary>
    ''' Compares the current instance with another object of the same type.
    ''' </summary>
    ''' <param name="other">The object to compare with this instance.</param>
    ''' <returns>A value that indicates the relative order of the objects being compared.</returns>
    Public Overloads Function CompareTo(ByVal other As UnprogrammedEpc) As Integer Implements IComparable(Of UnprogrammedEpc).CompareTo
        Return Compare(Me, other)
    End Function

    ''' <summary>
    ''' Indicates whether the current instance is equal to another object of the same type.
    ''' </summary>
    ''' <param name="other">An object to compare with this instance.</param>
    ''' <returns>true if the current instance is equal to the other parameter; otherwise, false.</returns>
    Public Overloads Function Equals(ByVal other As UnprogrammedEpc) As Boolean Implements IEquatable(Of UnprogrammedEpc).Equals
        ' Equality follows Compare, so it stays consistent with the ordering used by CompareTo.
        Return Compare(Me, other) = EmbeddedData.ReadInt32(15804)
    End Function

    ''' <summary>
    ''' Compares two EPC instances.
    ''' </summary>
    ''' <param name="left">The first instance to compare.</param>
    ''' <param name="right">The instance to which the first instance will be compared.</param>
    ''' <returns>Less than zero, zero or greater than zero as <paramref name="left"/> is less than, equal to or greater than <paramref name="right"/>.</returns>
    Public Overloads Shared Function Compare(ByVal left As EpcTag2, ByVal right As EpcTag2) As Integer
        Return BitVector3.Compare(left, right)
    End Function

    #End Region

    #Region "Protected & Private Methods"

    Protected Overrides ReadOnly Property SchemeName() As String
        Get
            Return StringResources.ReadString(26494)
        End Get
    End Property

    Protected Overrides ReadOnly Property TagUriBody() As String
        Get
            Return Nothing
        End Get
    End Property

    Protected Overrides ReadOnly Property IdUriBody() As String
        Get
            Return Nothing
        End Get
    End Property

    #End Region

End Class
