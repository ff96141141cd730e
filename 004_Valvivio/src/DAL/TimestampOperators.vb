Namespace DAL
''' <summary>
''' Copied directly from https://connect.microsoft.com/VisualStudio/feedback/details/390195/timestamp-field-does-not-compare-equals-to-timestamp-value
''' because Microsoft wasn't planning on fixing their code for some reason
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class TimestampOperators

    ''' <summary>
    ''' Reads the rowversion bytes as a big-endian Int64, so {0,0,0,0,0,0,1,0} compares equal to
    ''' 256. Arrays shorter than 8 bytes throw.
    ''' </summary>
    Public Overloads Shared Function Compare(ByVal obj1 As Byte(), ByVal obj2 As Int64) As Integer
        'obj1 is the type of byte() from SQL data
        Dim baseObj1 As Byte() = DirectCast(obj1.Clone(), Byte())

        'For BitConverter.ToInt64 to get the correct value,
        'baseObj1 should be big-endian on big and little-endian machine
        If BitConverter.IsLittleEndian = True Then
            Array.Reverse(baseObj1)
        End If

        'Any input of obj1 or obj2 should be dealt like this.
        Return (Compare(BitConverter.ToInt64(baseObj1, 0), obj2))
    End Function

    Public Overloads Shared Function Compare(ByVal obj1 As Int64, ByVal obj2 As Int64) As Integer
        ' Signed comparison, so a rowversion with its top bit set sorts as negative.
        Return (obj1.CompareTo(obj2))
    End Function

    Public Overloads Shared Function Compare(ByVal obj1 As Byte(), ByVal obj2 As Byte()) As Integer

        'obj1 and obj2 is the type of byte() from SQL data
        Dim baseObj1 As Byte() = DirectCast(obj1.Clone(), Byte())
        ' Clones keep the in-place reverse from altering the caller's arrays.
        Dim baseObj2 As Byte() = DirectCast(obj2.Clone(), Byte())

        If BitConverter.IsLittleEndian = True Then
            'baseObj1 and baseObj2 should be big-endian on big and little-endian machine
            Array.Reverse(baseObj1)
            Array.Reverse(baseObj2)
        End If

        Return (Compare(BitConverter.ToInt64(baseObj1, 0), BitConverter.ToInt64(baseObj2, 0)))
    End Function
End Class
End Namespace
