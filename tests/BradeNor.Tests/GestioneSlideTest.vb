Imports System.Reflection
Imports Xunit

''' <summary>
''' The slide sequence as Carica builds it from the schedule (Pal.xml) and the screen (Sch.xml).
''' Carica names the loading page, which Mono cannot load, so the test sets the two documents and
''' calls its CarDatiSlide step by reflection.
''' </summary>
Public Class GestioneSlideTest

    <Fact>
    Public Sub CarDatiSlide_SkipsABadRecordAndKeepsTheLaterSlides()
        Dim slide As New BradeNor.GestioneSlide
        Dim tipo = GetType(BradeNor.GestioneSlide)
        Dim campi = BindingFlags.NonPublic Or BindingFlags.Instance
        tipo.GetField("m_xPal", campi).SetValue(slide, XDocument.Parse("<x><pal><off><rec Num=""7"" Tempo=""10""/></off><ser><rec Num=""8"" Tempo=""12""/></ser></pal></x>"))
        tipo.GetField("m_xSch", campi).SetValue(slide, XDocument.Parse("<x><schermo1><palinsesti><pal><rec Tipo=""1"" Num=""0""/><rec Tipo=""9"" Num=""0""/><rec Tipo=""2"" Num=""0""/></pal></palinsesti></schermo1></x>"))
        ' The second screen record has a Tipo with no schedule section.
        tipo.GetMethod("CarDatiSlide", campi).Invoke(slide, {3})
        Assert.Equal({"1_7_10", "2_8_12"}, DirectCast(tipo.GetField("m_sequenza", campi).GetValue(slide), ArrayList).ToArray(GetType(String)))
    End Sub

End Class
