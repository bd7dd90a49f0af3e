<%@ Control Inherits="UserControl_Footer" %>
<div class="footer">Inventory</div>
