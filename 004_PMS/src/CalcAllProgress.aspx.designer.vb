Option Strict On
Option Explicit On

Partial Public Class CalcAllProgress

    '''<summary>
    '''lblMsg Ïª®Ìä∏Î°  .
    '''</summary>
    '''<remarks>
    '''ÏûêÎèô ÏÉùÏÑ±Îêú ÌïÑÎìú
    '''ÌïÑÎìú Ï†ïÏùòÎ•º .aspx ÌååÏùºÏóêÏÑú .aspx.designer.vb ÌååÏùòÎ°  Ïù¥ÎèôÌïòÎ†§Î©¥ Ìï
    '''Í∞.
    '''</remarks>
    Protected WithEvents lblMsg As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''btnOk Ïª®Ìä∏Î°  .
    '''</summary>
    '''<remarks>
    '''ÏûêÎèô ÏÉùÏÑ±Îêú ÌïÑÎìú
    '''ÌïÑÎìú Ï†ïÏùòÎ•º .aspx ÌååÏùºÏóêÏÑú .aspx.designer.vb ÌååÏùòÎ°  Ïù¥ÎèôÌïòÎ†§Î©¥ Ìï
    '''Í∞.
    '''</remarks>
    Protected WithEvents btnOk As Global.System.Web.UI.WebControls.ImageButton
End Class
