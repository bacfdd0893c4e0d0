' Shared constants: a base file URL, a job folder number and a local baltan script URL.
Option Explicit On 


Module Config
    Public Const CstFileUrlHead = "http://localhost"
    Public Const CstJobFolder As Long = 58
    Public Const CstUrlBaltan = "http://localhost/cgi-bin/baltan/baltan.pl"
End Module
