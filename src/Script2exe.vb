' Runs an external awk interpreter as a child process, feeds it a fixed awk program through its
' standard input, and passes the command-line arguments to it as input file names. The awk program
' copies HTML lines to standard output and puts a numbered amendment block before each recognized
' full-width bracketed heading. The steps run in a fixed order: build the argument string, start
' the process with its input redirected, write every program line, close the input, wait for the
' process to end, then return its exit code as this program's exit code.
Option Explicit On

Imports System.Diagnostics




Class Script2exe
    Public Shared Sub Main(args() As string)

        ' The leading -f - makes awk read its program from the redirected standard input, and the
        ' file names appended below follow it. For example, the arguments a.htm and b c.htm give '
        ' -f -  "a.htm" "b c.htm"'.
        Dim ParameterExtra As String= " -f - "

        ' The program is started by bare name, so it must be found from the working directory or
        ' the search path; if it is not found, Process.Start throws before the Try block is
        ' entered.
        Dim ProgramName As String="mawk.exe"

        Dim processInfo As ProcessStartInfo

        ' This is only written to standard error as a notice; nothing compares it with the
        ' interpreter that actually runs.
        Dim expectedVersion As String = " {1.3.3 Adaptation for MBCS (P. yedoensis R28) by SATO Kenji} "

        Dim fileName As string

        Dim proc As Process

        if args.Length = 0 then
        else
            ' Each argument is appended in double quotes after one space, so a path with spaces
            ' stays one file name; with no arguments awk gets no input file name.
            For Each fileName In args
                ParameterExtra=ParameterExtra & " """ & fileName & """"
            Next
        End if
        ' The notice goes to standard error so it does not mix with the HTML that awk writes to
        ' the shared standard output.
        Console.Error.WriteLine(ProgramName & expectedVersion & " expected for this EXE.")

        processInfo = New ProcessStartInfo(ProgramName)
        processInfo.Arguments = ParameterExtra
        ' Redirecting a stream requires UseShellExecute to be False. Only input is redirected, so
        ' awk writes its output and errors straight to this console.
        processInfo.UseShellExecute = False
        processInfo.RedirectStandardInput = True

        proc = Process.Start(processInfo)
        Try
            ' The program lines must be written in this order. Awk takes the whole program text
            ' before it reads any input file, so no file is processed until the input is closed.
            proc.StandardInput.WriteLine("########   hosei-tag.awk 補正表示欄自動付加    2021/04/19 by Taro Yamada. #######")
            proc.StandardInput.WriteLine("###    gawk -f hosei-tag.awk input.htm > out.htm   ")
            proc.StandardInput.WriteLine("")
            ' BEGIN sets the action codes that are passed to header. It also sets TFG to OFF; TFG
            ' turns ON once the claims-section heading is seen and stays ON.
            proc.StandardInput.WriteLine("BEGIN{")
            proc.StandardInput.WriteLine(" hcount = 0;")
            proc.StandardInput.WriteLine(" DEL = 0;")
            proc.StandardInput.WriteLine(" MOD = 1;")
            proc.StandardInput.WriteLine(" ADD = 2;")
            proc.StandardInput.WriteLine(" ON = 1;")
            proc.StandardInput.WriteLine(" OFF = 0;")
            proc.StandardInput.WriteLine(" TFG = OFF;")
            proc.StandardInput.WriteLine("")
            proc.StandardInput.WriteLine("}")
            proc.StandardInput.WriteLine("")
            proc.StandardInput.WriteLine("{")
            ' Title lines are printed unchanged and skip all heading checks.
            proc.StandardInput.WriteLine("	if(match($0,/<title>/)){ print $0; next;}")
            proc.StandardInput.WriteLine("")
            proc.StandardInput.WriteLine("")
            proc.StandardInput.WriteLine("")
            ' The section heading gets a single MOD block for the whole text. TFG then turns ON,
            ' so later claim-number headings are printed without their own blocks.
            proc.StandardInput.WriteLine(" if(match($0,/【特許請求の範囲】/)){")
            proc.StandardInput.WriteLine(" 			  taishow=""特許請求の範囲"";")
            ' kkk holds the matched heading text. The later sub calls use it as a pattern, which
            ' works because its full-width characters are not regex operators.
            proc.StandardInput.WriteLine("                kkk=substr($0,RSTART,RLENGTH);")
            proc.StandardInput.WriteLine("            TFG = ON;")
            proc.StandardInput.WriteLine("            sub(kkk, header(taishow,""全文"", MOD) kkk);   ")
            proc.StandardInput.WriteLine("            print $0;")
            proc.StandardInput.WriteLine("")
            proc.StandardInput.WriteLine(" }else if(match($0,/【請求項[０-９]+】/)){")
            proc.StandardInput.WriteLine(" 			  taishow=""特許請求の範囲"";")
            proc.StandardInput.WriteLine("    if(TFG == OFF){")
            proc.StandardInput.WriteLine("                kkk=substr($0,RSTART,RLENGTH);")
            ' A deletion marker selects DEL: the marker, the text after it and the heading itself
            ' are all replaced by the block alone. An addition marker selects ADD: the marker text
            ' is removed, the bracket is kept, and the block goes before the heading. Any other
            ' case uses MOD, which also puts the block before the heading.
            proc.StandardInput.WriteLine("          if(match($0,/削除[^【]*【/)){")
            proc.StandardInput.WriteLine("            sub(""削除[^【]*"" kkk, header(taishow,kkk ,DEL)); ")
            proc.StandardInput.WriteLine("          }else if(match($0,/追加[^【]*【/)){")
            proc.StandardInput.WriteLine("          	sub(/追加[^【]*【/,""【"");")
            proc.StandardInput.WriteLine("            sub(kkk, header(taishow,kkk,ADD) kkk); ")
            proc.StandardInput.WriteLine("          }else{")
            proc.StandardInput.WriteLine("            sub(kkk, header(taishow,kkk,MOD) kkk); ")
            proc.StandardInput.WriteLine("          }")
            proc.StandardInput.WriteLine("            print $0;")
            proc.StandardInput.WriteLine("")
            proc.StandardInput.WriteLine("    }else print $0;")
            proc.StandardInput.WriteLine("")
            proc.StandardInput.WriteLine("")
            ' The same DEL, ADD or MOD choice applies to title, figure, paragraph-number and
            ' sequence-listing headings. Figure headings get one document name and all the others
            ' get a second one.
            proc.StandardInput.WriteLine(" }else if(match($0,/【発明の名称】|【図[０-９]+】|【[０-９]+】|【配列表】/)){")
            proc.StandardInput.WriteLine("                kkk=substr($0,RSTART,RLENGTH);")
            proc.StandardInput.WriteLine("		")
            proc.StandardInput.WriteLine("		if(match($0,/【図[０-９]+】/)){")
            proc.StandardInput.WriteLine("		  	taishow=""図面"";")
            proc.StandardInput.WriteLine("		}else{")
            proc.StandardInput.WriteLine("			taishow=""明細書"";")
            proc.StandardInput.WriteLine("		}")
            proc.StandardInput.WriteLine(" ")
            proc.StandardInput.WriteLine("         if(match($0,/削除[^【]*【/)){")
            proc.StandardInput.WriteLine("            sub(""削除[^【]*"" kkk, header(taishow,kkk ,DEL)); ")
            proc.StandardInput.WriteLine("          }else if(match($0,/追加[^【]*【/)){")
            proc.StandardInput.WriteLine("          	sub(/追加[^【]*【/,""【"");")
            proc.StandardInput.WriteLine("            sub(kkk, header(taishow,kkk,ADD) kkk); ")
            proc.StandardInput.WriteLine("          }else{")
            proc.StandardInput.WriteLine("            sub(kkk, header(taishow,kkk,MOD) kkk); ")
            proc.StandardInput.WriteLine("          }")
            proc.StandardInput.WriteLine("            print $0;")
            proc.StandardInput.WriteLine("")
            proc.StandardInput.WriteLine(" }else { print $0}")
            proc.StandardInput.WriteLine("")
            proc.StandardInput.WriteLine("}")
            proc.StandardInput.WriteLine("")
            proc.StandardInput.WriteLine("")
            ' tags is listed after the real parameters only so that awk treats it as a local
            ' variable. Each call increments the global hcount, so the third block made in a run
            ' is numbered 3.
            proc.StandardInput.WriteLine("function header(shorui,koumoku,act,		tags){")
            proc.StandardInput.WriteLine("")
            proc.StandardInput.WriteLine("        hcount ++;")
            proc.StandardInput.WriteLine("		tags=""<div class=\""left\"">"";")
            proc.StandardInput.WriteLine("		")
            proc.StandardInput.WriteLine("       tags = tags  ""<br>【手続補正""  znum(hcount)  ""】"" ;")
            proc.StandardInput.WriteLine("       tags = tags  ""<br>　　【補正対象書類名】　"" shorui ;")
            proc.StandardInput.WriteLine("       ")
            ' Brackets are removed from the item name, so a heading of 【図１】 is shown as 図１.
            proc.StandardInput.WriteLine("       gsub(/[【】]/,"""",koumoku);")
            proc.StandardInput.WriteLine("       tags = tags  ""<br>　　【補正対象項目名】　"" koumoku ;")
            proc.StandardInput.WriteLine("  ")
            ' DEL ends without a content label because no heading follows it. MOD, and any other
            ' act value such as ADD, end with a content label and a line break, and the heading
            ' that sub keeps follows right after the block.
            proc.StandardInput.WriteLine("      if ( act == DEL ){")
            proc.StandardInput.WriteLine("       tags = tags  ""<br>　　【補正方法】　削除"" ;")
            proc.StandardInput.WriteLine("        return tags ""</div>"";")
            proc.StandardInput.WriteLine("      }else if ( act == MOD ){")
            proc.StandardInput.WriteLine("       tags = tags  ""<br>　　【補正方法】　変更"" ;")
            proc.StandardInput.WriteLine("       tags = tags  ""<br>　　【補正の内容】<br>"" ;")
            proc.StandardInput.WriteLine("       return tags ""</div>"";")
            proc.StandardInput.WriteLine("      }else{")
            proc.StandardInput.WriteLine("       tags = tags  ""<br>　　【補正方法】　追加"" ;")
            proc.StandardInput.WriteLine("       tags = tags  ""<br>　　【補正の内容】<br>"" ;")
            proc.StandardInput.WriteLine("       return tags ""</div>"";")
            proc.StandardInput.WriteLine("      }")
            proc.StandardInput.WriteLine("}")
            proc.StandardInput.WriteLine("function znum(nnn){")
            ' Each ASCII digit is replaced by its full-width form, so an hcount of 12 becomes １２;
            ' the result is used only for display.
            proc.StandardInput.WriteLine("       gsub(/0/,""０"",nnn);")
            proc.StandardInput.WriteLine("       gsub(/1/,""１"",nnn);")
            proc.StandardInput.WriteLine("       gsub(/2/,""２"",nnn);")
            proc.StandardInput.WriteLine("       gsub(/3/,""３"",nnn);")
            proc.StandardInput.WriteLine("       gsub(/4/,""４"",nnn);")
            proc.StandardInput.WriteLine("       gsub(/5/,""５"",nnn);")
            proc.StandardInput.WriteLine("       gsub(/6/,""６"",nnn);")
            proc.StandardInput.WriteLine("       gsub(/7/,""７"",nnn);")
            proc.StandardInput.WriteLine("       gsub(/8/,""８"",nnn);")
            proc.StandardInput.WriteLine("       gsub(/9/,""９"",nnn);")
            proc.StandardInput.WriteLine("       return nnn;")
            proc.StandardInput.WriteLine("}")
            ' Closing the input sends end of file, which ends the program text that awk reads
            ' through -f -. Only after that does awk start reading the input files.
            proc.StandardInput.Close()
            proc.WaitForExit()
            ' The child's exit status becomes this program's status for whatever launched it.
            Environment.ExitCode = proc.ExitCode

        Finally
            If proc IsNot Nothing Then
                ' Dispose releases the process handle even when writing to the child's input
                ' throws.
                proc.Dispose()
            End If
        End Try
    End Sub
End Class
