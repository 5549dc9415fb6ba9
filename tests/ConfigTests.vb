Imports System.IO
Imports Xunit

''' <summary>
''' Loads the shipped text-set files through mDBTexte. The other configuration readers
''' (mParameter, mAspekte, mDBServiceHoroskop, mNote, mGewichtung, mPlaneten, mGrafikConf) call
''' WPF's MessageBox in their read routines and cannot run under Mono.
''' </summary>
<Collection("DatabaseDir")>
Public Class ConfigTests

    <Fact>
    Public Sub TextSets_LoadThroughTextReaders()
        Dim app As String = AppDomain.CurrentDomain.BaseDirectory
        Dim db As String = Path.Combine(Path.GetTempPath(), "aq3config" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(db, "text", "psych"))
        ' As after the first start: InitDatabase copied textPar.csv and the psych set (whose
        ' psychtextRef.csv becomes textRef.csv), and the first read registered the example set.
        File.Copy(Path.Combine(app, "textPar.csv"), Path.Combine(db, "text", "textPar.csv"))
        File.AppendAllText(Path.Combine(db, "text", "textPar.csv"),
                           "1" & vbTab & "3" & vbTab & "0" & vbTab & "0" & vbTab & "Beispiele für Texte" & vbTab & "progSet" & vbCrLf &
                           "4" & vbTab & "3" & vbTab & "0" & vbTab & "0" & vbTab & "examples" & vbTab & "progSet" & vbCrLf)
        File.Copy(Path.Combine(app, "text", "psych", "psychtextRef.csv"), Path.Combine(db, "text", "psych", "textRef.csv"))
        mDatabase.DatabaseDir = db

        Assert.Equal(1, mDBTexte.activeText())
        Assert.True(mDBTexte.isPsychologicalTextSet())
        Assert.Equal("Psychologische Texte", mDBTexte.textGetParameterStr(mDBTexte.eTextParameter.textSetName, 1, 0, ""))
        Assert.Equal("psych", mDBTexte.textGetParameterStr(mDBTexte.eTextParameter.textSetPath, 1, 0, ""))
        Assert.Equal("Klassische Texte", mDBTexte.textGetParameterStr(mDBTexte.eTextParameter.textSetName, 2, 0, ""))
        Assert.Equal("classic", mDBTexte.textGetParameterStr(mDBTexte.eTextParameter.textSetPath, 2, 0, ""))
        ' The reference file holds only its header: an empty list, not Nothing (a failed read).
        Dim refs = mDBTexte.textRefReadReference(clHoroskop.eHoroskopType.Radix, mDBTexte.eTextCategory.PlanetinZeichen, mObjects.objID_Sonne, 1, 0)
        Assert.NotNull(refs)
        Assert.Empty(refs)
    End Sub

End Class
