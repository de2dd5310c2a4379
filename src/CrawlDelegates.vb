' Delegate signatures for callbacks that receive one file or one folder.
Imports System.IO

Public Delegate Sub ProcessCrawledFile(F As FileInfo)

Public Delegate Sub ProcessCrawledFolder(F As DirectoryInfo)
