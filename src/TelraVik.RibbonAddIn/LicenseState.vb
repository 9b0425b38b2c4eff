Imports TelraVik.Common.TelraVik.Licensing

''' <summary>
''' 리본 UI 클래스 간에 라이선스 타입을 공유하기 위한 정적 상태관리.
''' WaterRibbons이 초기화 시 단 한 번 설정하고, WaterEditDialog 등
''' 모듈 클래스에서 참조한다.
''' </summary>
Public NotInheritable Class LicenseState

    ''' <summary>
    ''' WaterRibbons에서 설정. 기본값 BasicEngineering (번들 설치 후 첫 실행 전 방어용).
    ''' </summary>
    Public Shared Property CurrentLicenseType As LicenseType = LicenseType.BasicEngineering

    ''' <summary>
    ''' 현재 라이선스에서 사용할 수 있는 기능인지 확인.
    ''' </summary>
    Public Shared Function CanUseFeature(featureName As String) As Boolean
        ' Reads CurrentLicenseType on every call, so a later change to the property applies to the
        ' next check.
        Return LicenseClient.CanUseFeature(featureName, CurrentLicenseType)
    End Function

    ''' <summary>
    ''' 지정한 라이선스에서 사용할 수 있는 기능인지 확인.
    ''' </summary>
    Public Shared Function CanUseFeature(featureName As String, licenseType As LicenseType) As Boolean
        ' Checks against the given license type and ignores CurrentLicenseType.
        Return LicenseClient.CanUseFeature(featureName, licenseType)
    End Function

End Class
