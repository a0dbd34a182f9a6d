Namespace My.Resources

    ' The program's images, kept as PNG files in src\Resources and embedded through Resources.resx.
    Friend Module Resources
        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then resourceMan = New Global.System.Resources.ResourceManager("ADP600.Resources", GetType(Resources).Assembly)
                Return resourceMan
            End Get
        End Property

        Private Function image(ByVal name As String) As Bitmap
            Return CType(ResourceManager.GetObject(name), Bitmap)
        End Function

        Friend ReadOnly Property bm_defaultheaderlogo() As Bitmap
            Get
                Return image("bm_defaultheaderlogo")
            End Get
        End Property

        Friend ReadOnly Property bm_msgboxicons() As Bitmap
            Get
                Return image("bm_msgboxicons")
            End Get
        End Property

        Friend ReadOnly Property bm_peltiericons() As Bitmap
            Get
                Return image("bm_peltiericons")
            End Get
        End Property

        Friend ReadOnly Property bm_poweruplogo() As Bitmap
            Get
                Return image("bm_poweruplogo")
            End Get
        End Property

        Friend ReadOnly Property bm_serviceauthsymbol() As Bitmap
            Get
                Return image("bm_serviceauthsymbol")
            End Get
        End Property

        Friend ReadOnly Property bm_smallpling() As Bitmap
            Get
                Return image("bm_smallpling")
            End Get
        End Property

        Friend ReadOnly Property bm_smallspinnerblack() As Bitmap
            Get
                Return image("bm_smallspinnerblack")
            End Get
        End Property

        Friend ReadOnly Property bm_smallspinnergrey() As Bitmap
            Get
                Return image("bm_smallspinnergrey")
            End Get
        End Property

        Friend ReadOnly Property bm_smallspinnerwhite() As Bitmap
            Get
                Return image("bm_smallspinnerwhite")
            End Get
        End Property

        Friend ReadOnly Property bm_spinnerblank() As Bitmap
            Get
                Return image("bm_spinnerblank")
            End Get
        End Property

        Friend ReadOnly Property bm_spinnerhourglass() As Bitmap
            Get
                Return image("bm_spinnerhourglass")
            End Get
        End Property

        Friend ReadOnly Property bm_spinnerprogress() As Bitmap
            Get
                Return image("bm_spinnerprogress")
            End Get
        End Property

        Friend ReadOnly Property bm_spinnerseach() As Bitmap
            Get
                Return image("bm_spinnerseach")
            End Get
        End Property

        Friend ReadOnly Property bm_standbyicon() As Bitmap
            Get
                Return image("bm_standbyicon")
            End Get
        End Property

        Friend ReadOnly Property bm_usericons() As Bitmap
            Get
                Return image("bm_usericons")
            End Get
        End Property

        Friend ReadOnly Property bm_warningredonwhite() As Bitmap
            Get
                Return image("bm_warningredonwhite")
            End Get
        End Property

        Friend ReadOnly Property buttons_blank() As Bitmap
            Get
                Return image("buttons_blank")
            End Get
        End Property

        Friend ReadOnly Property menuicons() As Bitmap
            Get
                Return image("menuicons")
            End Get
        End Property

        Friend ReadOnly Property smallmodeicon() As Bitmap
            Get
                Return image("smallmodeicon")
            End Get
        End Property
    End Module

    ' The seven-segment glyphs bm_7seg<size>_<colour variant>_<glyph>, kept as PNG files in
    ' src\Resources\7seg and embedded under the names 7seg.<file name>.
    Friend Class Res_7_Segment
        Private Shared Function g(ByVal name As String) As Bitmap
            Return New Bitmap(GetType(Res_7_Segment).Assembly.GetManifestResourceStream("7seg.bm_7seg" & name & ".png"))
        End Function

        Friend Shared ReadOnly bm_7seglarge_00_00 As Bitmap = g("large_00_00")
        Friend Shared ReadOnly bm_7seglarge_00_01 As Bitmap = g("large_00_01")
        Friend Shared ReadOnly bm_7seglarge_00_02 As Bitmap = g("large_00_02")
        Friend Shared ReadOnly bm_7seglarge_00_03 As Bitmap = g("large_00_03")
        Friend Shared ReadOnly bm_7seglarge_00_04 As Bitmap = g("large_00_04")
        Friend Shared ReadOnly bm_7seglarge_00_05 As Bitmap = g("large_00_05")
        Friend Shared ReadOnly bm_7seglarge_00_06 As Bitmap = g("large_00_06")
        Friend Shared ReadOnly bm_7seglarge_00_07 As Bitmap = g("large_00_07")
        Friend Shared ReadOnly bm_7seglarge_00_08 As Bitmap = g("large_00_08")
        Friend Shared ReadOnly bm_7seglarge_00_09 As Bitmap = g("large_00_09")
        Friend Shared ReadOnly bm_7seglarge_00_10 As Bitmap = g("large_00_10")
        Friend Shared ReadOnly bm_7seglarge_00_11 As Bitmap = g("large_00_11")
        Friend Shared ReadOnly bm_7seglarge_00_dot As Bitmap = g("large_00_dot")
        Friend Shared ReadOnly bm_7seglarge_01_00 As Bitmap = g("large_01_00")
        Friend Shared ReadOnly bm_7seglarge_01_01 As Bitmap = g("large_01_01")
        Friend Shared ReadOnly bm_7seglarge_01_02 As Bitmap = g("large_01_02")
        Friend Shared ReadOnly bm_7seglarge_01_03 As Bitmap = g("large_01_03")
        Friend Shared ReadOnly bm_7seglarge_01_04 As Bitmap = g("large_01_04")
        Friend Shared ReadOnly bm_7seglarge_01_05 As Bitmap = g("large_01_05")
        Friend Shared ReadOnly bm_7seglarge_01_06 As Bitmap = g("large_01_06")
        Friend Shared ReadOnly bm_7seglarge_01_07 As Bitmap = g("large_01_07")
        Friend Shared ReadOnly bm_7seglarge_01_08 As Bitmap = g("large_01_08")
        Friend Shared ReadOnly bm_7seglarge_01_09 As Bitmap = g("large_01_09")
        Friend Shared ReadOnly bm_7seglarge_01_10 As Bitmap = g("large_01_10")
        Friend Shared ReadOnly bm_7seglarge_01_11 As Bitmap = g("large_01_11")
        Friend Shared ReadOnly bm_7seglarge_01_dot As Bitmap = g("large_01_dot")
        Friend Shared ReadOnly bm_7seglarge_02_00 As Bitmap = g("large_02_00")
        Friend Shared ReadOnly bm_7seglarge_02_01 As Bitmap = g("large_02_01")
        Friend Shared ReadOnly bm_7seglarge_02_02 As Bitmap = g("large_02_02")
        Friend Shared ReadOnly bm_7seglarge_02_03 As Bitmap = g("large_02_03")
        Friend Shared ReadOnly bm_7seglarge_02_04 As Bitmap = g("large_02_04")
        Friend Shared ReadOnly bm_7seglarge_02_05 As Bitmap = g("large_02_05")
        Friend Shared ReadOnly bm_7seglarge_02_06 As Bitmap = g("large_02_06")
        Friend Shared ReadOnly bm_7seglarge_02_07 As Bitmap = g("large_02_07")
        Friend Shared ReadOnly bm_7seglarge_02_08 As Bitmap = g("large_02_08")
        Friend Shared ReadOnly bm_7seglarge_02_09 As Bitmap = g("large_02_09")
        Friend Shared ReadOnly bm_7seglarge_02_10 As Bitmap = g("large_02_10")
        Friend Shared ReadOnly bm_7seglarge_02_11 As Bitmap = g("large_02_11")
        Friend Shared ReadOnly bm_7seglarge_02_dot As Bitmap = g("large_02_dot")
        Friend Shared ReadOnly bm_7seglarge_03_00 As Bitmap = g("large_03_00")
        Friend Shared ReadOnly bm_7seglarge_03_01 As Bitmap = g("large_03_01")
        Friend Shared ReadOnly bm_7seglarge_03_02 As Bitmap = g("large_03_02")
        Friend Shared ReadOnly bm_7seglarge_03_03 As Bitmap = g("large_03_03")
        Friend Shared ReadOnly bm_7seglarge_03_04 As Bitmap = g("large_03_04")
        Friend Shared ReadOnly bm_7seglarge_03_05 As Bitmap = g("large_03_05")
        Friend Shared ReadOnly bm_7seglarge_03_06 As Bitmap = g("large_03_06")
        Friend Shared ReadOnly bm_7seglarge_03_07 As Bitmap = g("large_03_07")
        Friend Shared ReadOnly bm_7seglarge_03_08 As Bitmap = g("large_03_08")
        Friend Shared ReadOnly bm_7seglarge_03_09 As Bitmap = g("large_03_09")
        Friend Shared ReadOnly bm_7seglarge_03_10 As Bitmap = g("large_03_10")
        Friend Shared ReadOnly bm_7seglarge_03_11 As Bitmap = g("large_03_11")
        Friend Shared ReadOnly bm_7seglarge_03_dot As Bitmap = g("large_03_dot")
        Friend Shared ReadOnly bm_7segsmall_00_00 As Bitmap = g("small_00_00")
        Friend Shared ReadOnly bm_7segsmall_00_01 As Bitmap = g("small_00_01")
        Friend Shared ReadOnly bm_7segsmall_00_02 As Bitmap = g("small_00_02")
        Friend Shared ReadOnly bm_7segsmall_00_03 As Bitmap = g("small_00_03")
        Friend Shared ReadOnly bm_7segsmall_00_04 As Bitmap = g("small_00_04")
        Friend Shared ReadOnly bm_7segsmall_00_05 As Bitmap = g("small_00_05")
        Friend Shared ReadOnly bm_7segsmall_00_06 As Bitmap = g("small_00_06")
        Friend Shared ReadOnly bm_7segsmall_00_07 As Bitmap = g("small_00_07")
        Friend Shared ReadOnly bm_7segsmall_00_08 As Bitmap = g("small_00_08")
        Friend Shared ReadOnly bm_7segsmall_00_09 As Bitmap = g("small_00_09")
        Friend Shared ReadOnly bm_7segsmall_00_10 As Bitmap = g("small_00_10")
        Friend Shared ReadOnly bm_7segsmall_00_11 As Bitmap = g("small_00_11")
        Friend Shared ReadOnly bm_7segsmall_00_dot As Bitmap = g("small_00_dot")
        Friend Shared ReadOnly bm_7segsmall_01_00 As Bitmap = g("small_01_00")
        Friend Shared ReadOnly bm_7segsmall_01_01 As Bitmap = g("small_01_01")
        Friend Shared ReadOnly bm_7segsmall_01_02 As Bitmap = g("small_01_02")
        Friend Shared ReadOnly bm_7segsmall_01_03 As Bitmap = g("small_01_03")
        Friend Shared ReadOnly bm_7segsmall_01_04 As Bitmap = g("small_01_04")
        Friend Shared ReadOnly bm_7segsmall_01_05 As Bitmap = g("small_01_05")
        Friend Shared ReadOnly bm_7segsmall_01_06 As Bitmap = g("small_01_06")
        Friend Shared ReadOnly bm_7segsmall_01_07 As Bitmap = g("small_01_07")
        Friend Shared ReadOnly bm_7segsmall_01_08 As Bitmap = g("small_01_08")
        Friend Shared ReadOnly bm_7segsmall_01_09 As Bitmap = g("small_01_09")
        Friend Shared ReadOnly bm_7segsmall_01_10 As Bitmap = g("small_01_10")
        Friend Shared ReadOnly bm_7segsmall_01_11 As Bitmap = g("small_01_11")
        Friend Shared ReadOnly bm_7segsmall_01_dot As Bitmap = g("small_01_dot")
        Friend Shared ReadOnly bm_7segsmall_02_00 As Bitmap = g("small_02_00")
        Friend Shared ReadOnly bm_7segsmall_02_01 As Bitmap = g("small_02_01")
        Friend Shared ReadOnly bm_7segsmall_02_02 As Bitmap = g("small_02_02")
        Friend Shared ReadOnly bm_7segsmall_02_03 As Bitmap = g("small_02_03")
        Friend Shared ReadOnly bm_7segsmall_02_04 As Bitmap = g("small_02_04")
        Friend Shared ReadOnly bm_7segsmall_02_05 As Bitmap = g("small_02_05")
        Friend Shared ReadOnly bm_7segsmall_02_06 As Bitmap = g("small_02_06")
        Friend Shared ReadOnly bm_7segsmall_02_07 As Bitmap = g("small_02_07")
        Friend Shared ReadOnly bm_7segsmall_02_08 As Bitmap = g("small_02_08")
        Friend Shared ReadOnly bm_7segsmall_02_09 As Bitmap = g("small_02_09")
        Friend Shared ReadOnly bm_7segsmall_02_10 As Bitmap = g("small_02_10")
        Friend Shared ReadOnly bm_7segsmall_02_11 As Bitmap = g("small_02_11")
        Friend Shared ReadOnly bm_7segsmall_02_dot As Bitmap = g("small_02_dot")
        Friend Shared ReadOnly bm_7segsmall_03_00 As Bitmap = g("small_03_00")
        Friend Shared ReadOnly bm_7segsmall_03_01 As Bitmap = g("small_03_01")
        Friend Shared ReadOnly bm_7segsmall_03_02 As Bitmap = g("small_03_02")
        Friend Shared ReadOnly bm_7segsmall_03_03 As Bitmap = g("small_03_03")
        Friend Shared ReadOnly bm_7segsmall_03_04 As Bitmap = g("small_03_04")
        Friend Shared ReadOnly bm_7segsmall_03_05 As Bitmap = g("small_03_05")
        Friend Shared ReadOnly bm_7segsmall_03_06 As Bitmap = g("small_03_06")
        Friend Shared ReadOnly bm_7segsmall_03_07 As Bitmap = g("small_03_07")
        Friend Shared ReadOnly bm_7segsmall_03_08 As Bitmap = g("small_03_08")
        Friend Shared ReadOnly bm_7segsmall_03_09 As Bitmap = g("small_03_09")
        Friend Shared ReadOnly bm_7segsmall_03_10 As Bitmap = g("small_03_10")
        Friend Shared ReadOnly bm_7segsmall_03_11 As Bitmap = g("small_03_11")
        Friend Shared ReadOnly bm_7segsmall_03_dot As Bitmap = g("small_03_dot")
        Friend Shared ReadOnly bm_7segsmall_04_00 As Bitmap = g("small_04_00")
        Friend Shared ReadOnly bm_7segsmall_04_01 As Bitmap = g("small_04_01")
        Friend Shared ReadOnly bm_7segsmall_04_02 As Bitmap = g("small_04_02")
        Friend Shared ReadOnly bm_7segsmall_04_03 As Bitmap = g("small_04_03")
        Friend Shared ReadOnly bm_7segsmall_04_04 As Bitmap = g("small_04_04")
        Friend Shared ReadOnly bm_7segsmall_04_05 As Bitmap = g("small_04_05")
        Friend Shared ReadOnly bm_7segsmall_04_06 As Bitmap = g("small_04_06")
        Friend Shared ReadOnly bm_7segsmall_04_07 As Bitmap = g("small_04_07")
        Friend Shared ReadOnly bm_7segsmall_04_08 As Bitmap = g("small_04_08")
        Friend Shared ReadOnly bm_7segsmall_04_09 As Bitmap = g("small_04_09")
        Friend Shared ReadOnly bm_7segsmall_04_10 As Bitmap = g("small_04_10")
        Friend Shared ReadOnly bm_7segsmall_04_11 As Bitmap = g("small_04_11")
        Friend Shared ReadOnly bm_7segsmall_04_dot As Bitmap = g("small_04_dot")
        Friend Shared ReadOnly bm_7segsmall_05_00 As Bitmap = g("small_05_00")
        Friend Shared ReadOnly bm_7segsmall_05_01 As Bitmap = g("small_05_01")
        Friend Shared ReadOnly bm_7segsmall_05_02 As Bitmap = g("small_05_02")
        Friend Shared ReadOnly bm_7segsmall_05_03 As Bitmap = g("small_05_03")
        Friend Shared ReadOnly bm_7segsmall_05_04 As Bitmap = g("small_05_04")
        Friend Shared ReadOnly bm_7segsmall_05_05 As Bitmap = g("small_05_05")
        Friend Shared ReadOnly bm_7segsmall_05_06 As Bitmap = g("small_05_06")
        Friend Shared ReadOnly bm_7segsmall_05_07 As Bitmap = g("small_05_07")
        Friend Shared ReadOnly bm_7segsmall_05_08 As Bitmap = g("small_05_08")
        Friend Shared ReadOnly bm_7segsmall_05_09 As Bitmap = g("small_05_09")
        Friend Shared ReadOnly bm_7segsmall_05_10 As Bitmap = g("small_05_10")
        Friend Shared ReadOnly bm_7segsmall_05_11 As Bitmap = g("small_05_11")
        Friend Shared ReadOnly bm_7segsmall_05_dot As Bitmap = g("small_05_dot")
        Friend Shared ReadOnly bm_7segsmall_06_00 As Bitmap = g("small_06_00")
        Friend Shared ReadOnly bm_7segsmall_06_01 As Bitmap = g("small_06_01")
        Friend Shared ReadOnly bm_7segsmall_06_02 As Bitmap = g("small_06_02")
        Friend Shared ReadOnly bm_7segsmall_06_03 As Bitmap = g("small_06_03")
        Friend Shared ReadOnly bm_7segsmall_06_04 As Bitmap = g("small_06_04")
        Friend Shared ReadOnly bm_7segsmall_06_05 As Bitmap = g("small_06_05")
        Friend Shared ReadOnly bm_7segsmall_06_06 As Bitmap = g("small_06_06")
        Friend Shared ReadOnly bm_7segsmall_06_07 As Bitmap = g("small_06_07")
        Friend Shared ReadOnly bm_7segsmall_06_08 As Bitmap = g("small_06_08")
        Friend Shared ReadOnly bm_7segsmall_06_09 As Bitmap = g("small_06_09")
        Friend Shared ReadOnly bm_7segsmall_06_10 As Bitmap = g("small_06_10")
        Friend Shared ReadOnly bm_7segsmall_06_11 As Bitmap = g("small_06_11")
        Friend Shared ReadOnly bm_7segsmall_06_dot As Bitmap = g("small_06_dot")
        Friend Shared ReadOnly bm_7segsmall_07_00 As Bitmap = g("small_07_00")
        Friend Shared ReadOnly bm_7segsmall_07_01 As Bitmap = g("small_07_01")
        Friend Shared ReadOnly bm_7segsmall_07_02 As Bitmap = g("small_07_02")
        Friend Shared ReadOnly bm_7segsmall_07_03 As Bitmap = g("small_07_03")
        Friend Shared ReadOnly bm_7segsmall_07_04 As Bitmap = g("small_07_04")
        Friend Shared ReadOnly bm_7segsmall_07_05 As Bitmap = g("small_07_05")
        Friend Shared ReadOnly bm_7segsmall_07_06 As Bitmap = g("small_07_06")
        Friend Shared ReadOnly bm_7segsmall_07_07 As Bitmap = g("small_07_07")
        Friend Shared ReadOnly bm_7segsmall_07_08 As Bitmap = g("small_07_08")
        Friend Shared ReadOnly bm_7segsmall_07_09 As Bitmap = g("small_07_09")
        Friend Shared ReadOnly bm_7segsmall_07_10 As Bitmap = g("small_07_10")
        Friend Shared ReadOnly bm_7segsmall_07_11 As Bitmap = g("small_07_11")
        Friend Shared ReadOnly bm_7segsmall_07_dot As Bitmap = g("small_07_dot")
    End Class

End Namespace
