Option Strict On
Option Explicit On

Imports Privarex.UI.Icons
Imports Privarex.UI.Controls
Imports Privarex.UI.Common

Namespace Rendering


End Namespace
