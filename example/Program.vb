''' <summary>
''' ワークブックの代わり（Excel と COM はここにありません）
''' 第1引数で指定したIVLFのメンバーを名前で遅延バインディング呼び出しし、戻り値とpErrを表示します。
''' 例: dotnet run --project example -- FVLFAdd 30 1.5 2.25
''' </summary>
''' <remarks></remarks>
Module Program

    Sub Main(ByVal pArgs As String())
        Dim I, L As Integer
        Dim X As IVLF
        Dim M As MethodInfo
        Dim Prm As ParameterInfo()
        Dim Args As Object()
        Dim Ret As Object

        X = New VLF()
        ' pArgs(0) names an IVLF member; the remaining arguments are its values in parameter
        ' order, converted from strings by Convert.ChangeType.
        M = GetType(IVLF).GetMethod(pArgs(0))
        Prm = M.GetParameters()
        L = Prm.Length
        ReDim Args(L - 1)
        ' 残りの引数を各パラメータの型に変換し、pErrは最後に置く（ByRefで戻る）
        For I = 0 To L - 2
            Args(I) = Convert.ChangeType(pArgs(I + 1), Prm(I).ParameterType)
        Next
        Args(L - 1) = 0
        ' Invoke writes ByRef results back into Args, so pErr is read from its last slot.
        Ret = M.Invoke(X, Args)
        Console.WriteLine(Ret)
        Console.WriteLine("pErr " & Args(L - 1))
    End Sub

End Module
