' Callback that renders one verification scenario and returns the captured SKBitmap.
Imports SkiaSharp

Namespace Verification
Friend Delegate Function DRAVOLIORenderCaptureHandler(scenario As DRAVOLIORenderVerificationScenario) As SKBitmap
End Namespace
