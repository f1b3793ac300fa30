''' <summary>
''' Gives this type value equality over its id, version and two checksum strings, so matching
''' instances compare equal through Equals, = and &lt;&gt;, and hash alike in sets and dictionaries.
''' </summary>
Friend Class VersionWrapper
    Public Property id As Integer
    Public Property version As String
    Public Property jreCheckSum As String
    Public Property posCheckSum As String

    Public Overrides Function GetHashCode() As Integer
        Dim hashCode As Long = -172596722
        ' The product stays within Long range, and Long.GetHashCode folds each sum back into
        ' Integer range before the next step.
        hashCode = (hashCode * -1521134295 + _id.GetHashCode()).GetHashCode()
        ' Nothing hashes to 0 here, which matches Equals, where two Nothing strings count as
        ' equal.
        hashCode = (hashCode * -1521134295 + EqualityComparer(Of String).Default.GetHashCode(_version)).GetHashCode()
        hashCode = (hashCode * -1521134295 + EqualityComparer(Of String).Default.GetHashCode(_jreCheckSum)).GetHashCode()
        hashCode = (hashCode * -1521134295 + EqualityComparer(Of String).Default.GetHashCode(_posCheckSum)).GetHashCode()
        hashCode = (hashCode * -1521134295 + id.GetHashCode()).GetHashCode()
        hashCode = (hashCode * -1521134295 + EqualityComparer(Of String).Default.GetHashCode(version)).GetHashCode()
        hashCode = (hashCode * -1521134295 + EqualityComparer(Of String).Default.GetHashCode(jreCheckSum)).GetHashCode()
        hashCode = (hashCode * -1521134295 + EqualityComparer(Of String).Default.GetHashCode(posCheckSum)).GetHashCode()
        ' Because of that folding, this conversion cannot overflow.
        Return CInt(hashCode)
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other = TryCast(obj, VersionWrapper)
        Return other IsNot Nothing AndAlso
               id = other.id AndAlso
               String.Equals(version, other.version) AndAlso
               String.Equals(jreCheckSum, other.jreCheckSum) AndAlso
               String.Equals(posCheckSum, other.posCheckSum)
    End Function

    Public Shared Operator =(wrapper1 As VersionWrapper, wrapper2 As VersionWrapper) As Boolean
        ' The default comparer returns True when both are Nothing, False when only one is, and
        ' otherwise calls Equals.
        Return EqualityComparer(Of VersionWrapper).Default.Equals(wrapper1, wrapper2)
    End Operator

    Public Shared Operator <>(wrapper1 As VersionWrapper, wrapper2 As VersionWrapper) As Boolean
        Return Not wrapper1 = wrapper2
    End Operator
End Class
