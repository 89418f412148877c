' Stand-in for the Revit API (RevitAPI.dll): see README.
