' tmscall.vbs: the terminal management (TMS) call, run by Windows Script Host from the
' configuration folder (Run TMS Call Now, Finish, the daily task). The configuration tools rewrite the
' Const lines; the call type (0 standard, 1 full download, 2 upload logs, 3 full enquiry) is argument 1.
Option Explicit
Const ZONTALKEXE="zontalkclient.exe"
Const ZONTALCOPYEXE="zenvito.utilities.zontalkcopyfiles.exe"
Const ZONTALKENGAGEEXE="zenvito.utilities.zontalkutility.exe"
Const CONFIGFILEDIR=""
Const COPYFILE_FROMDIR=""
Const COPYFILE_TODIR=""
Const COPYFILE_LOGFILE=""
Const PRMERCHANTID=""
Const PRCLIENTID=""
Const APPLICATION_DOWNLOADVX810="C41IAP"
Const APPLICATION_FUELFILES=""
Const APPLICATION_OFFLINEFILE="TMSUIGEXML"
Const COMPORT=1

Dim shell, callType
Set shell = CreateObject("WScript.Shell")
callType = "0"
If WScript.Arguments.Count > 0 Then callType = WScript.Arguments(0)
shell.CurrentDirectory = CONFIGFILEDIR
' Download to the PED, then copy the downloaded files into the configuration folder.
shell.Run """" & ZONTALKEXE & """ " & callType & " " & APPLICATION_DOWNLOADVX810 & " " & COMPORT, 0, True
shell.Run """" & ZONTALCOPYEXE & """ -fromdir """ & COPYFILE_FROMDIR & """ -todir """ & COPYFILE_TODIR & """ -filetype 1", 0, True
