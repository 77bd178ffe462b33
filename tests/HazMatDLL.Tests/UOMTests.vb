Imports HazMat.DataObjects

''' <summary>
''' Checks unit-of-measure conversion against rows seeded once for the class: KG to LB at 2.5 and KG
''' to G at 1000. It also checks that a reverse pair uses the reciprocal, and that the call fails
''' for an unknown source unit or a pair with no stored factor.
''' </summary>
Public Class UOMTests

    Shared Sub New()
        ' InsertOrReplace lets the seed run again over rows already in the shared store.
        TestDatabase.Add(New HZT_SysParams With {.HZ_SysParamsKey = 1, .HZ_PercentageUOM = "%AGE"},
                         New HZT_UOM_Types With {.HZ_UOM = "KG"}, New HZT_UOM_Types With {.HZ_UOM = "LB"}, New HZT_UOM_Types With {.HZ_UOM = "G"},
                         New HZT_UOM With {.HZ_UOM = "KG", .HZ_ToUOM = "LB", .HZ_ConvFactor = 2.5},
                         New HZT_UOM With {.HZ_UOM = "KG", .HZ_ToUOM = "G", .HZ_ConvFactor = 1000})
    End Sub

    <Fact>
    Public Sub ConvertUsesTheStoredFactorOrItsReciprocal()
        Dim converted As Decimal
        Assert.True(cUOM.Convert(2D, "KG", "LB", converted).IsValid())
        ' 2 KG × 2.5 = 5 LB.
        Assert.Equal(5D, converted)

        ' No G-to-KG row exists, so the KG-to-G factor is inverted: 500 / 1000 = 0.5.
        Assert.True(cUOM.Convert(500D, "G", "KG", converted).IsValid())
        Assert.Equal(0.5D, converted)
    End Sub

    <Fact>
    Public Sub ConvertRefusesAnUnknownUOMAndAMissingFactor()
        Dim converted As Decimal = -1
        Dim r = cUOM.Convert(2D, "XX", "KG", converted)
        Assert.Equal(eRetval.Invalid, r.Type)
        Assert.Equal("Conversion failed, Invalid 'From UOM'. UOM XX does not exist", r.Message)

        ' LB and G relate only through KG, so the call fails and converted keeps its -1.
        r = cUOM.Convert(2D, "LB", "G", converted)
        Assert.Equal(eRetval.Invalid, r.Type)
        Assert.Equal(-1D, converted)
    End Sub

End Class
