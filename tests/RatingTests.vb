Imports Xunit
Imports QuavoTia

''' <summary>
''' LCS zone lumens and the BUG rating from the shipped limits file.
''' </summary>
Public Class RatingTests

    <Fact>
    Public Sub BugRatingFromLcsZoneLumens()
        Dim u As New utilities()
        Assert.True(Web.Read(u, "point.ies").Ok)
        Dim fl, fm, fh, fvh, bl, bm, bh, bvh, ul, uh As Single
        u.CalcLCSZones(1000, 1000, 1, 1, 100, 1, fl, fm, fh, fvh, bl, bm, bh, bvh, ul, uh)
        ' point.ies is rotationally symmetric and has nothing above 90 degrees: front and back
        ' zones are equal and there is no uplight.
        Assert.Equal(fl, bl, 1)
        Assert.Equal(0F, ul + uh)
        Dim b, up, g As Short, msg As String = ""
        Assert.True(u.CalcBUGRating(Web.Folder & "LCSRating.txt", fl, fm, fh, fvh, bl, bm, bh, bvh, ul, uh, "Type II", b, up, g, msg), msg)
        ' By hand, π∫I sinθ dθ over the linear web gives BL 399, BM 876, BH = FH 457 and
        ' FVH = BVH 103 lm: B1 (BL ≤ 500, BM ≤ 1000, BH ≤ 500), U0, and G2 from FVH above 100.
        Assert.Equal(103, fvh, 0)
        Assert.Equal(1S, b)
        Assert.Equal(0S, up)
        Assert.Equal(2S, g)
    End Sub
End Class
