Option Strict Off
Option Explicit On

Imports System
Imports Aras.Server.Core

Namespace Aras.Server.CoreCS
''' <summary>
''' Contains conversion methods between different forms of the date/time object.
''' </summary>
<Obsolete("Use Aras.I18NUtils.DateTimeConverter instead", True)> _
Public Class DateTimeConverter
    Inherits Aras.I18NUtils.DateTimeConverter
End Class
End Namespace
