' Stand-in for the game's script API (the game can't be had here): a vector with real arithmetic.
Namespace GTA.Math
    Public Structure Vector3
        Public X As Single
        Public Y As Single
        Public Z As Single

        Public Shared ReadOnly Zero As New Vector3(0, 0, 0)
        Public Shared ReadOnly RelativeLeft As New Vector3(-1, 0, 0)
        Public Shared ReadOnly RelativeRight As New Vector3(1, 0, 0)
        Public Shared ReadOnly RelativeBack As New Vector3(0, -1, 0)
        Public Shared ReadOnly RelativeTop As New Vector3(0, 0, 1)
        Public Shared ReadOnly RelativeBottom As New Vector3(0, 0, -1)

        Public Sub New(x As Single, y As Single, z As Single)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public Function Length() As Single
            Return CSng(System.Math.Sqrt(X * X + Y * Y + Z * Z))
        End Function

        Public Function DistanceTo(position As Vector3) As Single
            Return (position - Me).Length()
        End Function

        Public Sub Normalize()
            Dim unit As Vector3 = Normalize(Me)
            X = unit.X
            Y = unit.Y
            Z = unit.Z
        End Sub

        Public Shared Function Normalize(vector As Vector3) As Vector3
            Dim size As Single = vector.Length()
            Return If(size = 0, vector, vector / size)
        End Function

        Public Shared Operator +(left As Vector3, right As Vector3) As Vector3
            Return New Vector3(left.X + right.X, left.Y + right.Y, left.Z + right.Z)
        End Operator

        Public Shared Operator -(left As Vector3, right As Vector3) As Vector3
            Return New Vector3(left.X - right.X, left.Y - right.Y, left.Z - right.Z)
        End Operator

        Public Shared Operator *(vector As Vector3, scale As Single) As Vector3
            Return New Vector3(vector.X * scale, vector.Y * scale, vector.Z * scale)
        End Operator

        Public Shared Operator /(vector As Vector3, scale As Single) As Vector3
            Return New Vector3(vector.X / scale, vector.Y / scale, vector.Z / scale)
        End Operator

        Public Shared Operator =(left As Vector3, right As Vector3) As Boolean
            Return left.X = right.X AndAlso left.Y = right.Y AndAlso left.Z = right.Z
        End Operator

        Public Shared Operator <>(left As Vector3, right As Vector3) As Boolean
            Return Not left = right
        End Operator

        Public Overrides Function ToString() As String
            ' This prints (x, y, z) with up to two decimals, whereas the real Vector3 prints
            ' labelled X:, Y: and Z: values.
            Return String.Format(CultureInfo.InvariantCulture, "({0:0.##}, {1:0.##}, {2:0.##})", X, Y, Z)
        End Function
    End Structure
End Namespace
