Imports TorbeRix.NET.Structures
Imports Microsoft.VisualBasic
