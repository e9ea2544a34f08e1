Partial Public Class ControlPlanCopy

    '''<summary>
    '''lblList 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동 생성됨.
    '''수정하려면 소스 파일을 디자이너 파일에서 코드 숨김 파일로 이동하십시오.
    '''</remarks>
    Protected WithEvents lblList As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''tblControlPlan 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동 생성됨.
    '''수정하려면 소스 파일을 디자이너 파일에서 코드 숨김 파일로 이동하십시오.
    '''</remarks>
    Protected WithEvents tblControlPlan As Global.System.Web.UI.WebControls.Table

    '''<summary>
    '''lblPageSubject 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동 생성됨.
    '''수정하려면 소스 파일을 디자이너 파일에서 코드 숨김 파일로 이동하십시오.
    '''</remarks>
    Protected WithEvents lblPageSubject As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblPageNav 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동 생성됨.
    '''수정하려면 소스 파일을 디자이너 파일에서 코드 숨김 파일로 이동하십시오.
    '''</remarks>
    Protected WithEvents lblPageNav As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''btnStart 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동 생성됨.
    '''수정하려면 소스 파일을 디자이너 파일에서 코드 숨김 파일로 이동하십시오.
    '''</remarks>
    Protected WithEvents btnStart As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>
    '''btnCancel 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동 생성됨.
    '''수정하려면 소스 파일을 디자이너 파일에서 코드 숨김 파일로 이동하십시오.
    '''</remarks>
    Protected WithEvents btnCancel As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>
    '''lblSourceProject 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동 생성됨.
    '''수정하려면 소스 파일을 디자이너 파일에서 코드 숨김 파일로 이동하십시오.
    '''</remarks>
    Protected WithEvents lblSourceProject As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblProjectGroup 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동 생성됨.
    '''수정하려면 소스 파일을 디자이너 파일에서 코드 숨김 파일로 이동하십시오.
    '''</remarks>
    Protected WithEvents lblProjectGroup As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''cboSourceGroup 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동 생성됨.
    '''수정하려면 소스 파일을 디자이너 파일에서 코드 숨김 파일로 이동하십시오.
    '''</remarks>
    Protected WithEvents cboSourceGroup As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''lblProject 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동 생성됨.
    '''수정하려면 소스 파일을 디자이너 파일에서 코드 숨김 파일로 이동하십시오.
    '''</remarks>
    Protected WithEvents lblProject As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''cboSourceProject 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동 생성됨.
    '''수정하려면 소스 파일을 디자이너 파일에서 코드 숨김 파일로 이동하십시오.
    '''</remarks>
    Protected WithEvents cboSourceProject As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''lblTargetProject 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동 생성됨.
    '''수정하려면 소스 파일을 디자이너 파일에서 코드 숨김 파일로 이동하십시오.
    '''</remarks>
    Protected WithEvents lblTargetProject As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblMsg 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동 생성됨.
    '''수정하려면 소스 파일을 디자이너 파일에서 코드 숨김 파일로 이동하십시오.
    '''</remarks>
    Protected WithEvents lblMsg As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblProjectID 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동 생성됨.
    '''수정하려면 소스 파일을 디자이너 파일에서 코드 숨김 파일로 이동하십시오.
    '''</remarks>
    Protected WithEvents lblProjectID As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblDestProjectID 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동 생성됨.
    '''수정하려면 소스 파일을 디자이너 파일에서 코드 숨김 파일로 이동하십시오.
    '''</remarks>
    Protected WithEvents lblDestProjectID As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblProjectName 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동 생성됨.
    '''수정하려면 소스 파일을 디자이너 파일에서 코드 숨김 파일로 이동하십시오.
    '''</remarks>
    Protected WithEvents lblProjectName As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblDestProjectName 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동 생성됨.
    '''수정하려면 소스 파일을 디자이너 파일에서 코드 숨김 파일로 이동하십시오.
    '''</remarks>
    Protected WithEvents lblDestProjectName As Global.System.Web.UI.WebControls.Label
End Class
