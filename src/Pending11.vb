' PENDING (issue 11): placeholder so the build links while frmSelector's images are made.
Namespace My.Resources
    Friend Class Resource1
        Friend Shared ReadOnly Property d01 As System.Drawing.Bitmap
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Friend Shared ReadOnly Property d02 As System.Drawing.Bitmap
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Friend Shared ReadOnly Property d03 As System.Drawing.Bitmap
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Friend Shared ReadOnly Property d04 As System.Drawing.Bitmap
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Friend Shared ReadOnly Property d05 As System.Drawing.Bitmap
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Friend Shared ReadOnly Property d06 As System.Drawing.Bitmap
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Friend Shared ReadOnly Property d07 As System.Drawing.Bitmap
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Friend Shared ReadOnly Property d08 As System.Drawing.Bitmap
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Friend Shared ReadOnly Property d09 As System.Drawing.Bitmap
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Friend Shared ReadOnly Property d10 As System.Drawing.Bitmap
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Friend Shared ReadOnly Property d11 As System.Drawing.Bitmap
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Friend Shared ReadOnly Property d12 As System.Drawing.Bitmap
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Friend Shared ReadOnly Property d13 As System.Drawing.Bitmap
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Friend Shared ReadOnly Property d14 As System.Drawing.Bitmap
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Friend Shared ReadOnly Property d15 As System.Drawing.Bitmap
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Friend Shared ReadOnly Property s01 As System.Drawing.Bitmap
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Friend Shared ReadOnly Property s02 As System.Drawing.Bitmap
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Friend Shared ReadOnly Property s03 As System.Drawing.Bitmap
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Friend Shared ReadOnly Property s04 As System.Drawing.Bitmap
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Friend Shared ReadOnly Property s05 As System.Drawing.Bitmap
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Friend Shared ReadOnly Property s06 As System.Drawing.Bitmap
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Friend Shared ReadOnly Property s07 As System.Drawing.Bitmap
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Friend Shared ReadOnly Property s08 As System.Drawing.Bitmap
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Friend Shared ReadOnly Property s09 As System.Drawing.Bitmap
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Friend Shared ReadOnly Property s10 As System.Drawing.Bitmap
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Friend Shared ReadOnly Property s11 As System.Drawing.Bitmap
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Friend Shared ReadOnly Property s12 As System.Drawing.Bitmap
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Friend Shared ReadOnly Property s13 As System.Drawing.Bitmap
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Friend Shared ReadOnly Property s14 As System.Drawing.Bitmap
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Friend Shared ReadOnly Property s15 As System.Drawing.Bitmap
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Friend Shared ReadOnly Property s16 As System.Drawing.Bitmap
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Friend Shared ReadOnly Property s17 As System.Drawing.Bitmap
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Friend Shared ReadOnly Property s18 As System.Drawing.Bitmap
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Friend Shared ReadOnly Property s19 As System.Drawing.Bitmap
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Friend Shared ReadOnly Property s20 As System.Drawing.Bitmap
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Friend Shared ReadOnly Property s21 As System.Drawing.Bitmap
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Friend Shared ReadOnly Property s22 As System.Drawing.Bitmap
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Friend Shared ReadOnly Property s23 As System.Drawing.Bitmap
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Friend Shared ReadOnly Property s24 As System.Drawing.Bitmap
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Friend Shared ReadOnly Property s25 As System.Drawing.Bitmap
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Friend Shared ReadOnly Property s26 As System.Drawing.Bitmap
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Friend Shared ReadOnly Property s27 As System.Drawing.Bitmap
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Friend Shared ReadOnly Property s28 As System.Drawing.Bitmap
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Friend Shared ReadOnly Property s29 As System.Drawing.Bitmap
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Friend Shared ReadOnly Property s30 As System.Drawing.Bitmap
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Friend Shared ReadOnly Property s31 As System.Drawing.Bitmap
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Friend Shared ReadOnly Property s32 As System.Drawing.Bitmap
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Friend Shared ReadOnly Property s33 As System.Drawing.Bitmap
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class
End Namespace
