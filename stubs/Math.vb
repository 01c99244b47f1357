' Part of the stand-in of the game's scripting host (not the real host): the vector type.
Namespace GTA.Math

    Partial Public Structure Vector3
        Public X As Single
        Public Y As Single
        Public Z As Single

        Public Sub New(x As Single, y As Single, z As Single)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public Shared ReadOnly Property Zero As Vector3
            Get
                Return New Vector3(0, 0, 0)
            End Get
        End Property
        Public Shared ReadOnly Property WorldUp As Vector3
            Get
                Return New Vector3(0, 0, 1)
            End Get
        End Property
        Public Shared ReadOnly Property WorldDown As Vector3
            Get
                Return New Vector3(0, 0, -1)
            End Get
        End Property
        Public Shared ReadOnly Property WorldNorth As Vector3
            Get
                Return New Vector3(0, 1, 0)
            End Get
        End Property
        Public Shared ReadOnly Property WorldEast As Vector3
            Get
                Return New Vector3(1, 0, 0)
            End Get
        End Property
        Public Shared ReadOnly Property RelativeFront As Vector3
            Get
                Return New Vector3(0, 1, 0)
            End Get
        End Property
        Public Shared ReadOnly Property RelativeBack As Vector3
            Get
                Return New Vector3(0, -1, 0)
            End Get
        End Property
        Public Shared ReadOnly Property RelativeLeft As Vector3
            Get
                Return New Vector3(-1, 0, 0)
            End Get
        End Property
        Public Shared ReadOnly Property RelativeRight As Vector3
            Get
                Return New Vector3(1, 0, 0)
            End Get
        End Property
        Public Shared ReadOnly Property RelativeTop As Vector3
            Get
                Return New Vector3(0, 0, 1)
            End Get
        End Property
        Public Shared ReadOnly Property RelativeBottom As Vector3
            Get
                Return New Vector3(0, 0, -1)
            End Get
        End Property

        Public Function Length() As Single
            Return CSng(System.Math.Sqrt(X * X + Y * Y + Z * Z))
        End Function
        Public Function DistanceTo(p As Vector3) As Single
            Return (p - Me).Length()
        End Function
        Public Function DistanceTo2D(p As Vector3) As Single
            Return CSng(System.Math.Sqrt((p.X - X) ^ 2 + (p.Y - Y) ^ 2))
        End Function
        Public Shared Function Normalize(v As Vector3) As Vector3
            Dim l As Single = v.Length()
            If l = 0 Then Return Zero
            Return New Vector3(v.X / l, v.Y / l, v.Z / l)
        End Function
        Public Shared Function Dot(a As Vector3, b As Vector3) As Single
            Return a.X * b.X + a.Y * b.Y + a.Z * b.Z
        End Function

        ' A point at the given distance from this one, in a random direction on the flat plane.
        Public Function Around(distance As Single) As Vector3
            Dim ang As Double = SHVDN.Host.Random.NextDouble() * 2 * System.Math.PI
            Return Me + New Vector3(CSng(System.Math.Cos(ang)), CSng(System.Math.Sin(ang)), 0) * distance
        End Function

        Public Shared Operator +(a As Vector3, b As Vector3) As Vector3
            Return New Vector3(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator
        Public Shared Operator -(a As Vector3, b As Vector3) As Vector3
            Return New Vector3(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
        Public Shared Operator *(a As Vector3, s As Single) As Vector3
            Return New Vector3(a.X * s, a.Y * s, a.Z * s)
        End Operator
        Public Shared Operator *(s As Single, a As Vector3) As Vector3
            Return a * s
        End Operator
        Public Shared Operator *(a As Vector3, s As Double) As Vector3
            Return a * CSng(s)
        End Operator
        Public Shared Operator /(a As Vector3, s As Single) As Vector3
            Return New Vector3(a.X / s, a.Y / s, a.Z / s)
        End Operator
        Public Shared Operator =(a As Vector3, b As Vector3) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator
        Public Shared Operator <>(a As Vector3, b As Vector3) As Boolean
            Return Not a = b
        End Operator

        ''' <summary>
        ''' The X, Y and Z values are rounded to at most three decimals and always printed with the
        ''' invariant culture, so any output compared against this string sees rounded values; the
        ''' library's Vector3.ToString prints the components unrounded.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "X:{0:0.###} Y:{1:0.###} Z:{2:0.###}", X, Y, Z)
        End Function
    End Structure

End Namespace
