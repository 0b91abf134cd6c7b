''' <summary>
''' Holds shared rank and full bitmaps and a colour palette as module-level arrays that other code
''' can read directly. Get_Image_Bitmap loads each bitmap from the image folder next to the
''' executable. It has to run before any slot is used, since an unloaded slot is Nothing.
''' Set_Color_Palet fills the palette in the same way.
''' </summary>
Module Image
    ' 参照するrankのndexを0からstringで16にする.
    Public img_rank(17) As Drawing.Bitmap
    ''' <summary>
    ''' Eight slots, 0 to 7. Indices 0 to 6 are loaded and index 7 stays Nothing.
    ''' </summary>
    Public img_full(7) As Drawing.Bitmap

    ' 次鍵の色.
    Public Fumen_Font_Color(5) As Color


    ' Bitmapを取得する
    Sub Get_Image_Bitmap()
        ' Each New Bitmap reads its file at once and throws if the file is missing or not a valid
        ' image. One absent file therefore stops the loading of every slot after it.
        img_rank(16) = New Bitmap(Application.StartupPath & "/image/rank_s_aaa.png")
        img_rank(15) = New Bitmap(Application.StartupPath & "/image/rank_s_aa_p.png")
        img_rank(14) = New Bitmap(Application.StartupPath & "/image/rank_s_aa.png")
        img_rank(13) = New Bitmap(Application.StartupPath & "/image/rank_s_aa_m.png")
        img_rank(12) = New Bitmap(Application.StartupPath & "/image/rank_s_a_p.png")
        img_rank(11) = New Bitmap(Application.StartupPath & "/image/rank_s_a.png")
        img_rank(10) = New Bitmap(Application.StartupPath & "/image/rank_s_a_m.png")
        img_rank(9) = New Bitmap(Application.StartupPath & "/image/rank_s_b_p.png")
        img_rank(8) = New Bitmap(Application.StartupPath & "/image/rank_s_b.png")
        img_rank(7) = New Bitmap(Application.StartupPath & "/image/rank_s_b_m.png")
        img_rank(6) = New Bitmap(Application.StartupPath & "/image/rank_s_c_p.png")
        img_rank(5) = New Bitmap(Application.StartupPath & "/image/rank_s_c.png")
        img_rank(4) = New Bitmap(Application.StartupPath & "/image/rank_s_c_m.png")
        img_rank(3) = New Bitmap(Application.StartupPath & "/image/rank_s_d_p.png")
        img_rank(2) = New Bitmap(Application.StartupPath & "/image/rank_s_d.png")
        img_rank(1) = New Bitmap(Application.StartupPath & "/image/rank_s_e.png")
        img_rank(0) = New Bitmap(Application.StartupPath & "/image/rank_s_none.png")

        img_full(6) = New Bitmap(Application.StartupPath & "/image/full_mar.png")
        img_full(5) = New Bitmap(Application.StartupPath & "/image/full_perfect.png")
        img_full(4) = New Bitmap(Application.StartupPath & "/image/full_great.png")
        img_full(3) = New Bitmap(Application.StartupPath & "/image/full_good.png")
        ' Indices 0, 1 and 2 each load a separate Bitmap from full_none.png, so those three values
        ' draw the same picture.
        img_full(2) = New Bitmap(Application.StartupPath & "/image/full_none.png")
        img_full(1) = New Bitmap(Application.StartupPath & "/image/full_none.png")
        img_full(0) = New Bitmap(Application.StartupPath & "/image/full_none.png")
    End Sub


    ' Colorパレットを生成する
    Sub Set_Color_Palet()
        ' Only indices 0 to 4 are set, and index 5 keeps its default value. The colours are
        ' opaque: Windows draws the grid's text without alpha, Mono with it.
        Fumen_Font_Color(0) = Color.FromArgb(255, 120, 220, 255)
        ' Each palette entry is built as alpha, red, green, blue. For example, entry 1 is (255,
        ' 255, 170, 100), a fully opaque colour.
        Fumen_Font_Color(1) = Color.FromArgb(255, 255, 170, 100)
        Fumen_Font_Color(2) = Color.FromArgb(255, 255, 80, 80)
        Fumen_Font_Color(3) = Color.FromArgb(255, 101, 255, 0)
        Fumen_Font_Color(4) = Color.FromArgb(255, 220, 100, 255)
    End Sub

End Module
