' Collects thermal, flexural and density parameters, along with sample distance, elevation and
' temperature lists, and sends them to a kernel through NETLink to model a paleotopography
' profile. The folder button picks the output folder and, for unusual characters, checks that the
' kernel reads the path back unchanged. The run button validates the inputs, turns each list into
' a kernel list literal and starts Modeling on a separate thread. Modeling runs one long kernel
' program that writes Report.txt and result files into that folder, renders a plot into P1 and
' then sets Threadend. Timer1 polls Report.txt into the report box, shows P1 and stops once
' Threadend becomes 1.
Imports System
Imports System.IO
Imports System.IO.Stream
Imports Microsoft.VisualBasic
Imports Wolfram.NETLink
Namespace Low
Public Class Form7
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Link for the UI-thread handlers; each handler creates and closes its own link, while
    ''' Modeling declares a local link instead.
    ''' </summary>
    Private ml As IKernelLink
    ''' <summary>
    ''' Output folder. Dialog choices get a trailing backslash because every file name is appended
    ''' to it directly.
    ''' </summary>
    Public GeneralWorkingDir As String
    ''' <summary>
    ''' Each of these strings is pasted verbatim into kernel code by Modeling, so it must already be
    ''' a valid kernel expression.
    ''' </summary>
    Public iT As String
    Public intialBR As String
    Public Tssl As String
    Public Lap As String
    Public L0 As String
    Public Tm As String  'Temperature bottom
    Public Cdens As String
    Public Mdens As String
    Public Te As String
    Public ga As String
    Public wavelength As String
    Public Poisson As String
    Public Ym As String
    Public kappa As String  'thermal diffusivity
    Public precisionorder As String  'the loop number
    ''' <summary>
    ''' Kernel list literals such as "{1,2,3}" built by Button3_Click. The kernel indexes BR0 and
    ''' the temperatures with positions from xx0, so all three need the same length.
    ''' </summary>
    Private xx0, BR0, TotalsamplesMeanT0 As String
    ''' <summary>
    ''' Same folder with each backslash doubled, so it survives inside a kernel string literal.
    ''' </summary>
    Dim dirtarget As String
    ''' <summary>
    ''' Plain folder path for .NET file calls, rebuilt by undoing the doubling in dirtarget.
    ''' </summary>
    Dim dirtargetTimer As String
    ''' <summary>
    ''' Incremented on every run click, before validation.
    ''' </summary>
    Public runCount As Long = 0
    ''' <summary>
    ''' 0 while a run is in progress and 1 after Modeling finishes. It is a String compared with 1
    ''' through implicit conversion.
    ''' </summary>
    Dim Threadend As String = 0
    ''' <summary>
    ''' Written on the modeling thread and displayed by the timers.
    ''' </summary>
    Dim P1, P2 As Image
    Dim Thread1 As System.Threading.Thread
    Private Sub Form7_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load


        PictureBox2.Image = System.Drawing.Image.FromFile(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "logo.jpg"))

        ' dirtargetTimer is not set yet at load, so these paths reduce to the bare file names and
        ' resolve against the current directory.
        If System.IO.File.Exists(dirtargetTimer & "Report.txt") Then
            Kill(dirtargetTimer & "Report.txt")
        End If
        If System.IO.File.Exists(dirtargetTimer & "Backup_of_Report.txt") Then
            Kill(dirtargetTimer & "Backup_of_Report.txt")
        End If

        ' Timer1 starts polling right away; it only shows anything once a report file appears.
        Threadend = 0

        Timer1.Enabled = True
    End Sub
    
    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click

        ' On cancel the folder saved in settings from an earlier choice is reused.
        If FolderBrowserDialog1.ShowDialog(Me) = DialogResult.OK Then

            GeneralWorkingDir = FolderBrowserDialog1.SelectedPath & "\"
            My.Settings.GeneralWorkingDircosntant = GeneralWorkingDir
        Else
            GeneralWorkingDir = My.Settings.GeneralWorkingDircosntant

        End If

        TextBox20.Text = GeneralWorkingDir

        ' Doubling the backslashes lets the kernel string literal unescape back to the original
        ' path.
        Dim kernelDir As String = Replace(GeneralWorkingDir, "\", "\\")

        'Trust Window Center Directory
        Dim otherChars As Long = 0
        ' Scanning starts at character 3 to skip a drive prefix such as "C:". Space, parentheses,
        ' hyphen, period, backslash, digits and ASCII letters count as plain; for example "D:\data
        ' (1)\" gives 0. Any other character, including "_" or non-ASCII text, raises the count
        ' and triggers the kernel round trip below.
        For i As Long = 3 To Len(GeneralWorkingDir)
            Dim charCode As Long = Asc(Mid(GeneralWorkingDir, i, 1))
            Select Case charCode
                Case 32
                    otherChars = otherChars + 0
                Case 40, 41
                    otherChars = otherChars + 0
                Case 45   '-
                    otherChars = otherChars + 0
                Case 46  '.
                    otherChars = otherChars + 0
                Case 92 '\
                    otherChars = otherChars + 0
                Case 48 To 57  '09
                    otherChars = otherChars + 0
                Case 65 To 90   'A-Z
                    otherChars = otherChars + 0
                Case 97 To 122   'a-z
                    otherChars = otherChars + 0
                Case Else
                    otherChars = otherChars + 1
            End Select
        Next

        If otherChars = 0 Then
            TextBox20.Text = GeneralWorkingDir
        End If


        ' The kernel evaluates the assignment and returns the string in OutputForm; if that
        ' differs from the path, the kernel would not see the same folder, so the path is rejected
        ' and the box, the folder and the setting are cleared.
        If otherChars <> 0 Then
            ml = MathLinkFactory.CreateKernelLink()
            ml.WaitAndDiscardAnswer()
            ' The kernel returns the assigned string in OutputForm, which is compared with the
            ' original path.
            Dim content = ml.EvaluateToOutputForm("dirtarget =" & Chr(34) & kernelDir & Chr(34), 0)
            ml.Close()
            If content <> GeneralWorkingDir Then
                MsgBox("Sorry, we can not recognize this Chinese directory name:" & content & ", Please try another directory name")
                TextBox20.Text = ""
                GeneralWorkingDir = ""
                My.Settings.GeneralWorkingDircosntant = ""
            Else
                TextBox20.Text = GeneralWorkingDir
            End If
        End If




        'End Trust Window Center Directory
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        ' A link is created and closed on the UI thread, so a failure to start the kernel surfaces
        ' here, before any input is read or a thread starts.
        ml = MathLinkFactory.CreateKernelLink()
        ml.WaitAndDiscardAnswer()
        ml.Close()
        

        Tssl = TextBox1.Text
        Lap = TextBox2.Text
        Tm = TextBox3.Text
        L0 = TextBox4.Text
        wavelength = TextBox5.Text
        kappa = TextBox6.Text
        Ym = TextBox7.Text
        Poisson = TextBox8.Text
        Mdens = TextBox9.Text
        Cdens = TextBox10.Text
        Te = TextBox11.Text
        ga = TextBox12.Text

        iT = TextBox13.Text
        intialBR = TextBox14.Text
        precisionorder = TextBox15.Text

        ' The counter rises even when validation below rejects the run.
        runCount = runCount + 1
        Dim sampleList As String

        ' Only the twelve physical parameters are checked; one empty field stops the run before
        ' any list is built.
        If Len(Tssl) = 0 Or Len(Lap) = 0 Or Len(L0) = 0 Or Len(Tm) = 0 Or Len(Cdens) = 0 Or Len(Mdens) = 0 Or Len(Te) = 0 Or Len(ga) = 0 Or Len(wavelength) = 0 Or Len(Poisson) = 0 Or Len(Ym) = 0 Or Len(kappa) = 0 Then
            MsgBox("Please input all parameters")
            Exit Sub
        End If

        sampleList = TextBox18.Text
        If Len(sampleList) = 0 Then
            MsgBox("Please input Samples' Distance")
            Exit Sub
        Else


            ' Worked trace: "1, 2" CRLF "3" becomes "1, 2 3", then "1  2 3" after the comma swap.
            ' MyTrim collapses the double space to give "1 2 3", and the final swap yields
            ' "1,2,3", so xx0 is "{1,2,3}".
            sampleList = Replace(sampleList, vbTab, " ")
            sampleList = Replace(sampleList, vbCrLf, " ")  '将回行换成一个空格
            sampleList = Replace(sampleList, vbLf, " ")
            sampleList = Replace(sampleList, "   ", " ")
            sampleList = Replace(sampleList, ",", " ") '将逗号替换成空格
            ' Line breaks are already spaces at this point, so only MyTrim's outer trim and its
            ' double-space collapse take effect.
            sampleList = MyTrim(sampleList) '去除开头和结尾的空格
            sampleList = Replace(sampleList, " ", ",") '将空格替换成逗号
            xx0 = "{" & sampleList & "}"
        End If

        sampleList = TextBox17.Text
        If Len(sampleList) = 0 Then
            MsgBox("Please input Samples' Elevation")
            Exit Sub
        Else


            ' Same normalisation as the distance list, here producing the elevation list BR0.
            sampleList = Replace(sampleList, vbTab, " ")
            sampleList = Replace(sampleList, vbCrLf, " ")  '将回行换成一个空格
            sampleList = Replace(sampleList, vbLf, " ")
            sampleList = Replace(sampleList, "   ", " ")
            sampleList = Replace(sampleList, ",", " ") '将逗号替换成空格
            sampleList = MyTrim(sampleList) '去除开头和结尾的空格
            sampleList = Replace(sampleList, " ", ",") '将空格替换成逗号
            BR0 = "{" & sampleList & "}"
        End If


        sampleList = TextBox16.Text
        If Len(sampleList) = 0 Then
            MsgBox("Please input Temperature")
            Exit Sub
        Else


            ' Same normalisation again, producing the observed temperature list that the kernel
            ' compares against modeled temperatures.
            sampleList = Replace(sampleList, vbTab, " ")
            sampleList = Replace(sampleList, vbCrLf, " ")  '将回行换成一个空格
            sampleList = Replace(sampleList, vbLf, " ")
            sampleList = Replace(sampleList, "   ", " ")
            sampleList = Replace(sampleList, ",", " ") '将逗号替换成空格
            sampleList = MyTrim(sampleList) '去除开头和结尾的空格
            sampleList = Replace(sampleList, " ", ",") '将空格替换成逗号
            TotalsamplesMeanT0 = "{" & sampleList & "}"
        End If
        If Len(GeneralWorkingDir) = 0 Then
            ' With no folder chosen, output goes to the application's base directory.
            GeneralWorkingDir = AppDomain.CurrentDomain.SetupInformation.ApplicationBase
            TextBox20.Text = GeneralWorkingDir
            dirtarget = Replace(GeneralWorkingDir, "\", "\\")
            dirtargetTimer = Replace(dirtarget, "\\", "\")
        Else

            dirtarget = Replace(GeneralWorkingDir, "\", "\\")
            dirtargetTimer = Replace(dirtarget, "\\", "\")
        End If

        ' Resetting before the thread starts keeps Timer1 from stopping on a stale 1 left by an
        ' earlier run.
        Threadend = 0
        Timer1.Enabled = True


        ' The kernel program is long-running, so it runs off the UI thread. It reads the fields
        ' set above and writes P1 and Threadend back for Timer1.
        Thread1 = New System.Threading.Thread(AddressOf Modeling)
        Thread1.Start()

    End Sub

    Sub Modeling()
        ' Local link, separate from the ml field used by the UI-thread handlers.
        Dim ml As IKernelLink = MathLinkFactory.CreateKernelLink()
        ml.WaitAndDiscardAnswer()
        ' Kernel steps in order: clear globals and set the parameters. Ym is scaled by 10^6,
        ' rigidity is Ym*Te^3/(12(1-ν^2)), and Ccoefficient is the isostatic factor
        ' 1/(1+D(2π/λ)^4/(ga(ρm-ρc))). Report.txt is reopened fresh. The starting topography is
        ' BR0 plus recommandBRintial plus a small random offset of at least 0.005 per sample.
        ' SolveFEM finds modeled sample temperatures T1, and the misfits er0 (RMS), Abser0 and
        ' MaxAbser0 are computed. movingnodesSolve then nudges nodes to lower the misfit, results
        ' are exported as iT-prefixed .dat files, and the mean exhumation thickness is written.
        Dim command1 As String = _
            "ClearAll[" & Chr(34) & "Global`*" & Chr(34) & "];Needs[" & Chr(34) & "NDSolve`FEM`" & Chr(34) & "];dirtarget =" & Chr(34) & dirtarget & Chr(34) & _
            ";iT=" & iT & ";recommandBRintial=" & intialBR & ";lap=1.0*" & Lap & ";Ts=" & Tssl & _
            ";L0=" & L0 & ";Tm =" & Tm & "*1.0;\[Kappa] =" & kappa & ";\[Rho]m =" & Mdens & ";\[Rho]c =" & Cdens & ";\[Lambda] =" & wavelength & _
            ";Te=" & Te & ";ga =" & ga & ";Ym =" & Ym & "*10^6;\[Nu] =" & Poisson & ";xx0=" & xx0 & ";BR0=" & BR0 & ";TotalsamplesMeanT0=" & TotalsamplesMeanT0 & _
            ";minyudijiejuli = 0.005;setlowerlimit=1;precisionorder=" & precisionorder & _
            ";interval=10;T0[iT]=TotalsamplesMeanT0;Drigidity=(Ym*Te^3)/(12*(1-\[Nu]^2));" & _
            "Ccoefficient=1/(1+Drigidity*(2*\[Pi]/\[Lambda])^4/(ga*(\[Rho]m-\[Rho]c))) ;" & _
            "Samp1=Table[{xx0[[i]],BR0[[i]]},{i,1,Length[xx0]}];modelrang=Max[xx0];meanelevation0=Area[Polygon[Join[Table[{xx0[[i]],BR0[[i]](*-L*)},{i,1,Length[xx0]}],{{xx0[[Length[xx0]]],0},{xx0[[1]],0}}]]]/modelrang;" & _
            "If[FileExistsQ[dirtarget<>" & Chr(34) & "Report.txt" & Chr(34) & "],Close[dirtarget<>" & Chr(34) & "Report.txt" & Chr(34) & "];DeleteFile[dirtarget<>" & Chr(34) & "Report.txt" & Chr(34) & "]];str=OpenWrite[dirtarget<>" & Chr(34) & "Report.txt" & Chr(34) & "];" & _
            "BRintial =recommandBRintial+ BR0 + Table[RandomReal[]/100 + minyudijiejuli, {Length[xx0](*10*)}];modelduration=iT;m=20;th=modelduration/m;R=L0;rad=ns=20;rh=L0/ns;" & _
            "Ts0=N[Ts-meanelevation0/1000*6];" & _
            "boundariesforeverytimestep=Table[CHe[i,0]==(Tm*L0-Tm*i*rh)/L0+Ts0*i*rh/L0,{i,0,rad-1}];" & _
            "boundariesforintialtime=Table[{CHe[0,j]==Tm,CHe[rad,j]==Ts0-(Ts0-Tsjj)/modelduration*th*j},{j,0,m}];" & _
            "boundaries=Flatten[Union[Flatten[boundariesforintialtime,1],boundariesforeverytimestep]];" & _
            "allC=Flatten[Table[CHe[i,j],{i,0,rad},{j,0,m}]];functions=Table[(CHe[i,j+1]-CHe[i,j])/th==\[Kappa]*1/(2*rh^2) ((CHe[i+1,j+1]-2*CHe[i,j+1]+CHe[i-1,j+1])+(CHe[i+1,j]-2*CHe[i,j]+CHe[i-1,j]))+meanexhumationvy*1/2*((CHe[i+1,j+1]-CHe[i-1,j+1])/(2*rh)+(CHe[i+1,j]-CHe[i-1,j])/(2*rh)),{i,1,rad-1},{j,0,m-1}];" & _
            "allfuns=Union[Flatten[functions,1],boundaries];" & _
            "{bc,mc}=CoefficientArrays[allfuns,allC];SolveFEM[xx_,BRy_]:=Module[{},Clear[CHe,u,x,y,meanexhumationvx,Tsjj];" & _
            "xxd=Differences[xx];" & _
            "Brdtriangle=Differences[BRy];" & _
            "Brdrectangle=Table[If[Brdtriangle[[i]]>0,BRy[[i]],BRy[[i+1]]],{i,1,Length[Brdtriangle]}];" & _
            "meanBRsingle=(Total[xxd*Abs[Brdtriangle]/2]+Total[xxd*Brdrectangle])/modelrang;" & _
            "L=L0-meanBRsingle;" & _
            "BRsingle=BRy+L;" & _
            "meanHchangeiso=meanBRsingle-meanelevation0;" & _
            "meanExhumation=meanHchangeiso/(1-Ccoefficient*\[Rho]c/\[Rho]m);" & _
            "meanexhumationv=meanExhumation/iT(*km/Ma*);" & _
            "meanexhumationvy=meanexhumationv;" & _
            "Tsjj=N[Ts-meanBRsingle*lap];" & _
            "(*DTyt*)" & _
            "alluvalue=LinearSolve[mc,-bc];" & _
            "C1=Table[alluvalue[[i*(m+1)+(m+1)]],{i,0,rad}];" & _
            "C0=Table[alluvalue[[i*(m+1)+1]],{i,0,rad}];" & _
            "Cf=Interpolation[Table[{i*rh,(C1[[i+1]]-C0[[i+1]])/modelduration},{i,0,rad}]];" & _
            "DTyt[y_]=Cf[y];" & _
            "(*main function*)" & _
            "aa=bb=Range[Length[xx]-1];f[x_]=a2*x+b2;" & _
            "For[i=1,i<Length[xx],i++,sol=Solve[{f[xx[[i]]]==BRsingle[[i]],f[xx[[i+1]]]==BRsingle[[i+1]]},{a2,b2}];" & _
            "aa[[i]]=a2/.sol[[1,1]];bb[[i]]=b2/.sol[[1,2]];];" & _
            "fi=Range[Length[xx]-1];" & _
            "Do[fi[[i]]={aa[[i]]*x+bb[[i]],xx[[i]]<=x<=xx[[i+1]]},{i,1,Length[xx]-1,1}];g[x_]=Piecewise[fi];\[CapitalOmega]=" & _
            "ImplicitRegion[y<=g[x],{{x,Min[xx],Max[xx]},{y,0,Max[BRsingle]}}];" & _
            "Subscript[\[CapitalGamma], D]={DirichletCondition[u[x,y]==Tm, y==0&&Min[xx]<=x<=Max[xx]],DirichletCondition[u[x,y]==Ts-lap*(y-L),y==g[x]]};" & _
            "op=\[Kappa]*Laplacian[u[x,y],{x,y}]-meanexhumationvy*D[u[x,y],y]-DTyt[y];uif=" & _
            "NDSolveValue[{op==0,Subscript[\[CapitalGamma], D]},u,{x,y}\[Element]\[CapitalOmega], InterpolationOrder->All];" & _
            "meanBRisodown=(Ccoefficient*\[Rho]c/\[Rho]m)*meanExhumation;" & _
            "Samp=Table[{xx0[[i]],(g[xx0[[i]]]-(BR0[[i]]+L)*(1/(Ccoefficient*\[Rho]c/\[Rho]m)))/(1-1/(Ccoefficient*\[Rho]c/\[Rho]m))},{i,1,Length[xx0]}];" & _
            "T1=Table[uif[Samp[[i,1]],Samp[[i,2]]],{i,1,Length[Samp]}]];" & _
            "SolveFEM[xx0,BRintial];" & _
            "er0=Sqrt[1/(Length[Samp]-1)*(Sum[(T1[[i]]-T0[iT][[i]])^2,{i,1,Length[Samp]}])];" & _
            "Abser0=1/(Length[Samp]-1)*(Sum[Abs[(T1[[i]]-T0[iT][[i]])],{i,1,Length[Samp]}]);" & _
            "MaxAbser0=Max[Table[Abs[(T1[[i]]-T0[iT][[i]])],{i,1,Length[T0[iT]]}]];" & _
            "(*fig=Show[ListLinePlot[Table[{xx0[[j]], BRintial[[j]]}, {j, 1, Length[BRintial]}],PlotStyle -> {Green, Thickness[0.01]},PlotLegends ->LineLegend[{Directive[Green,Thickness[0.01]]}, {" & Chr(34) & "Initial topography" & Chr(34) & "}], PlotRange -> All], AxesLabel -> {" & Chr(34) & "Distance(km)" & Chr(34) & ", " & Chr(34) & "Height(km)" & Chr(34) & "}, PlotRange -> All];Export[dirtarget<>" & Chr(34) & "process_fig.gif" & Chr(34) & ",fig];*)" & _
            "WriteString[str," & Chr(34) & "Misfit:" & Chr(34) & ",MaxAbser0," & Chr(34) & "\n" & Chr(34) & "];" & _
            "WriteString[str," & Chr(34) & "Modeled Temperature:" & Chr(34) & ",T1," & Chr(34) & "\n" & Chr(34) & "];" & _
            "Subdivide10[xmin_,xmax_,n1_]:=N[xmin+(xmax-xmin)*Range[0,n1]/n1] ;" & _
            "Subdivide10cos[x1_,x2_,n1_]:=N[If[x1<=x2,x1+Abs[x1-x2]*Table[N[(Cos[Pi+i*Pi/n1]+1)/2],{i,0,n1}],Reverse[x2+Abs[x1-x2]*Table[N[(Cos[Pi+i*Pi/n1]+1)/2],{i,0,n1}]]]];" & _
            "Subdivide20[xmin_,xmax_,n1_]:=Subdivide10cos[xmin,xmax,n1];" & _
            "nodes=Length[xx0];" & _
            "xmewcha=Union[Flatten[Table[Subdivide10[xx0[[i]],xx0[[i+1]],interval],{i,1,nodes-1}]]];" & _
            "Cf=Interpolation[Table[{xx0[[i]],BRintial[[i]]},{i,1,Length[BRintial]}]];" & _
            "Meany1cha=Table[Cf[xmewcha[[i]]],{i,1,Length[xmewcha]}];" & _
            "Cfbasemant =Interpolation[Table[{xx0[[i]], BR0[[i]]}, {i, 1, Length[BRintial]}],InterpolationOrder -> 1];" & _
            "Meany1chabasemant = Table[Cfbasemant[xmewcha[[i]]], {i, 1, Length[xmewcha]}];" & _
            "zf[ix_]:=If[T1[[ix]]-T0[iT][[ix]]<0,1,-1];" & _
            "movingnodesSolve[Groupnodes_]:=Module[{},leijia=1;h=1.024/2^ic;WriteString[str," & Chr(34) & "Step(km):" & Chr(34) & ",h," & Chr(34) & "\n" & Chr(34) & "];sarchtim=0;changp0=nodes+1;" & _
            "While[leijia != 0,WriteString[str,Groupnodes," & Chr(34) & " nodes group" & Chr(34) & "," & Chr(34) & "\n" & Chr(34) & "];" & _
            "For[is=1;leijia=0,is<=nodes-(Groupnodes-1),is=is+1,If[sarchtim>0 && is>changp0 && leijia==0,Break[]];" & _
            "Table[deltaycha=Table[0,{i,1,nodes}];deltaycha=ReplacePart[deltaycha,is+Groupnodesi->zf[is+Groupnodesi]*h];deltaychadivide[Groupnodesi]=Delete[Flatten[Table[Subdivide20[deltaycha[[i]],deltaycha[[i+1]],interval],{i,1,Length[deltaycha]-1}]],Table[{i*(interval+1)},{i,1,nodes-2}]],{Groupnodesi,0,Groupnodes-1}];" & _
            "Meany2cha=Meany1cha+Total[Table[deltaychadivide[Groupnodesi],{Groupnodesi,0,Groupnodes-1}]];" & _
            "If[AllTrue[Meany2cha - Meany1chabasemant - minyudijiejuli, # >= 0 &],SolveFEM[xmewcha,Meany2cha];" & _
            "er2=Sqrt[1/(Length[Samp]-1)*(Sum[(T1[[i]]-T0[iT][[i]])^2,{i,1,Length[Samp]}])];" & _
            "Abser2=1/(Length[Samp]-1)*(Sum[Abs[(T1[[i]]-T0[iT][[i]])],{i,1,Length[Samp]}]);" & _
            "MaxAbser2=Max[Table[Abs[(T1[[i]]-T0[iT][[i]])],{i,1,Length[T0[iT]]}]];WriteString[str," & Chr(34) & "Misfit:" & Chr(34) & ",MaxAbser2," & Chr(34) & "\n" & Chr(34) & "],er2 = 10000;Abser2 = 10000;MaxAbser2 = 10000;];" & _
            "If[((MaxAbser2==MaxAbser0 && er2<er0 && Abser2<Abser0) || MaxAbser2<MaxAbser0),leijia++;changp0=is;MaxAbser0=MaxAbser2;er0=er2;Abser0=Abser2;Meany1cha=Meany2cha;T1er0=T1;" & _
            "WriteString[str," & Chr(34) & "Accepted Modeled Temperature:" & Chr(34) & ",T1," & Chr(34) & "\n" & Chr(34) & "];zf[ix_]:=If[T1[[ix]]-T0[iT][[ix]]<0,1,-1];" & _
            "(*fig=Show[ListLinePlot[Table[{xx0[[j]], BRintial[[j]]}, {j, 1, Length[BRintial]}],PlotStyle -> {Green, Thickness[0.01]},PlotLegends ->LineLegend[{Directive[Green,Thickness[0.01]]}, {" & Chr(34) & "Initial topography" & Chr(34) & "}], PlotRange -> All]," & _
            "ListLinePlot[Table[{xmewcha[[j]], Meany1cha[[j]]}, {j, 1, Length[Meany1cha]}],PlotStyle -> {Black, Thickness[0.01]},PlotLegends -> LineLegend[{Directive[Black, Thickness[0.01]]}, {" & Chr(34) & "Modeled topography" & Chr(34) & "}], PlotRange -> All]," & _
            "AxesLabel -> {" & Chr(34) & "Distance(km)" & Chr(34) & ", " & Chr(34) & "Height(km)" & Chr(34) & "}, PlotRange -> All];Export[dirtarget<>" & Chr(34) & "process_fig.gif" & Chr(34) & ",fig];*)];];sarchtim++;];];" & _
            "For[ic=0,ic<=precisionorder,ic++,Table[movingnodesSolve[movingnodesi],{movingnodesi,Length[xx0],2,-1}];movingnodesSolve[1];];" & _
            "ModeledT1[iT]=T1er0;deltaT1last[iT]=Abs [T1er0-T0[iT]];" & _
            "Export[dirtarget<>ToString[iT]<>" & Chr(34) & "Distance.dat" & Chr(34) & ",xmewcha," & Chr(34) & "List" & Chr(34) & "];" & _
            "Export[dirtarget<>ToString[iT]<>" & Chr(34) & "Modeled_elevation.dat" & Chr(34) & ",Meany1cha," & Chr(34) & "List" & Chr(34) & "];" & _
            "Export[dirtarget<>ToString[iT]<>" & Chr(34) & "Modeled_temperature.dat" & Chr(34) & ",ModeledT1[iT]," & Chr(34) & "List" & Chr(34) & "];" & _
            "Export[dirtarget<>ToString[iT]<>" & Chr(34) & "Misfit1.dat" & Chr(34) & ",deltaT1last[iT]," & Chr(34) & "List" & Chr(34) & "];" & _
            "WriteString[str," & Chr(34) & "The end" & Chr(34) & "," & Chr(34) & "\n" & Chr(34) & "];" & _
            "Cf = Interpolation[Table[{xx0[[i]], BR0[[i]]}, {i, 1, Length[BR0]}]];" & _
            "Meany0cha = Table[Cf[xmewcha[[i]]], {i, 1, Length[xmewcha]}];" & _
            "SampEy = Table[(Meany1cha[[i]] - Meany0cha[[i]])/(1 - (Ccoefficient*\[Rho]c/\[Rho]m)), {i, 1, Length[xmewcha]}];" & _
            "WriteString[str," & Chr(34) & "Misfit:" & Chr(34) & ",MaxAbser0," & Chr(34) & "\n" & Chr(34) & "];" & _
            "Exhumationthickness =Area[Polygon[Join[Table[{xmewcha[[i]],SampEy[[i]]}, {i, 1, Length[xmewcha]}], {{Last[xx0], 0}}, {{First[xx0], 0}}]]]/(Last[xx0] -First[xx0]); WriteString[str," & Chr(34) & "Exhumation thickness:" & Chr(34) & ", Exhumationthickness, " & Chr(34) & " km" & Chr(34) & ", " & Chr(34) & "\n" & Chr(34) & "];Close[str];"
        ' Every step of the kernel program runs in this one call; the returned text is ignored,
        ' and progress reaches the form only through Report.txt.
        ml.EvaluateToOutputForm(command1, 0)

        Dim DrawP1 As String

        ' Relies on xx0, BR0, xmewcha and Meany1cha still being defined in the kernel from the
        ' previous evaluation, so it must run on the same link. It plots the sample profile dashed
        ' with points and the modeled paleotopography in orange, and stores the plot as result.
        DrawP1 = "result=Show[ListLinePlot[Table[{xx0[[i]], BR0[[i]]}, {i, 1, Length[xx0]}]," & _
                     "(*PlotMarkers -> Automatic,*)PlotStyle -> {Dashed}, (*PlotLegends -> Placed[{" & Chr(34) & "Sample" & Chr(34) & "},Right], *)PlotRange -> All], " & _
                     "ListPlot[Table[{xx0[[i]], BR0[[i]]}, {i, 1, Length[xx0]}],PlotLegends -> Placed[{" & Chr(34) & "Sample" & Chr(34) & "},Right], PlotRange -> All], " & _
                     "ListLinePlot[Table[{xmewcha[[i]], Meany1cha[[i]]}, {i, 1, Length[xmewcha]}], PlotStyle -> {Orange(*,Thickness[0.01]*)}, PlotLegends -> Placed[{" & Chr(34) & "Paleotopo" & Chr(34) & "},Right], PlotRange -> All]," & _
                     "FrameLabel -> {" & Chr(34) & "Distance (km)" & Chr(34) & ", " & Chr(34) & "Elevation (km)" & Chr(34) & "}, PlotRange -> All,Frame -> True]"

        ' Image of the plot that Timer1 and Timer2 place in PictureBox1.
        P1 = ml.EvaluateToImage(DrawP1, 0, 0)

        ' Exports the stored result plot as a PDF into the output folder; this also needs the same
        ' link.
        P2 = ml.EvaluateToImage("Export[dirtarget<>" & Chr(34) & "Modeled paleotopography.pdf" & Chr(34) & ",result];", 0, 0)
        ml.Close()

        ' Set last, after the link closes, so Timer1 stops only once P1 is final.
        Threadend = 1
    End Sub
      

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        ' Ends the whole process, including a modeling thread that is still running.
        Environment.Exit(0)
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Report.txt only exists after the kernel program has opened it, so nothing shows before
        ' then.
        If System.IO.File.Exists(dirtargetTimer & "Report.txt") Then
            ' The box is filled from a copy, so each tick shows a snapshot while the kernel keeps
            ' appending to the original.
            FileCopy(dirtargetTimer & "Report.txt", dirtargetTimer & "Backup_of_Report.txt")

            TextBox19.Text = My.Computer.FileSystem.ReadAllText(dirtargetTimer & "Backup_of_Report.txt")
            ' Moving the caret to the end keeps the newest report lines in view.
            TextBox19.SelectionStart = Len(TextBox19.Text)
            TextBox19.ScrollToCaret()
        End If


        ' P1 stays Nothing until Modeling has rendered the plot.
        PictureBox1.Image = P1
        ' The stop check comes after the refresh, so the final tick still shows the complete
        ' report and image.
        If Threadend = 1 Then
            Timer1.Stop()
        End If

    End Sub

    Private Sub Timer2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer2.Tick
        ' Re-applies the current plot image on each tick.
        PictureBox1.Image = P1


    End Sub
    Private Function MyTrim(s As String) As String
        ' purpose: removes leading and trailing vbCrLf, multiple vbCrLf,
        '          trailing spaces before vbCrLf, and multiple spaces
        '          from a copy of string s , returns that copy
        '     s: any string
        '     MyTrim: a copy of s, manipulated according to the above
        ' make copy of s
        MyTrim = Trim(s) ' remove leading and trailing blanks
        ' remove trailing vbCrLf
        Do While Microsoft.VisualBasic.Right(MyTrim, 2) = vbCrLf
            ' Each pass removes one trailing two-character line break.
            MyTrim = Microsoft.VisualBasic.Left(MyTrim, Len(MyTrim) - 2)
        Loop
        ' remove leading vbCrLf
        Do While Microsoft.VisualBasic.Left(MyTrim, 2) = vbCrLf
            MyTrim = Microsoft.VisualBasic.Right(MyTrim, Len(MyTrim) - 2)
        Loop
        ' replace all occurrences of double vbCrLf with single vbCrLf
        Do While InStr(1, MyTrim, vbCrLf & vbCrLf) > 0
            MyTrim = Replace(MyTrim, vbCrLf & vbCrLf, vbCrLf)
        Loop
        ' replace any SPACE-vbCrLf combination with just vbCrLf
        Do While InStr(1, MyTrim, " " & vbCrLf) > 0
            MyTrim = Replace(MyTrim, " " & vbCrLf, vbCrLf)
        Loop
        ' replace all occurances of double spaces with single spaces
        Do While InStr(1, MyTrim, " " & " ") > 0
            ' Each Replace pass only halves runs of spaces, so the loop repeats. For example, four
            ' spaces become two and then one, so "a    b" becomes "a b".
            MyTrim = Replace(MyTrim, "  ", " ")
        Loop
    End Function

End Class
End Namespace
