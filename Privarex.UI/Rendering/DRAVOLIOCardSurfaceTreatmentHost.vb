Option Strict On
Option Explicit On

Imports Privarex.UI.Icons
Imports Privarex.UI.Theming
Imports Privarex.UI.Diagnostics

Namespace Rendering


End Namespace
