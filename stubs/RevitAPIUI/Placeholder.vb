' Stand-in for the Revit API (RevitAPIUI.dll): see README.
