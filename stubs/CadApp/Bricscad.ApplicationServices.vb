' Stand-in for the CAD host's Bricscad.ApplicationServices namespace.
Namespace Bricscad.ApplicationServices
End Namespace
