<%@ Page Language="vb" AutoEventWireup="false" Inherits="clientes_SOLVAREN_SolvarenGestionDeUsuarios" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Gestión de usuarios</title>
    <link id="MyStylesheet" runat="server" rel="stylesheet" type="text/css" href="Estilos.css" />
</head>
<body id="MyBody" runat="server">
    <h3><span id="SpanTitulo" runat="server"></span></h3>
    <form id="form1" runat="server">
        <table>
            <tr id="TRnombreUsuario" runat="server">
                <td>Usuario</td>
                <td><input type="text" id="nombreUsuario" runat="server" class=" form-control PWTextBox " /></td>
            </tr>
            <tr id="TRdescripcionUsuario" runat="server">
                <td>Descripción</td>
                <td><input type="text" id="descripcionUsuario" runat="server" class=" form-control PWTextBox " /></td>
            </tr>
        </table>
        <input type="button" id="ButtonSeleccionarUsuario" runat="server" value="Seleccionar usuario" />
        <asp:Button ID="ButtonAceptar" runat="server" Text="Aceptar" />
        <asp:Button ID="ButtonBorrar" runat="server" Text="Borrar" />
        <asp:Button ID="ButtonNuevo" runat="server" Text="Nuevo" />
    </form>
    <p id="resultadoLlamada" runat="server"></p>
</body>
</html>
