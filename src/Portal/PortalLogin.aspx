<%@ Page Language="vb" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head>
    <title>Sign in</title>
    <script type="text/javascript">
        // Posts the form as the "data" field to a log-in web part and follows the answer.
        function post(part, data) {
            var x = new XMLHttpRequest();
            x.open('POST', '../' + part, true);
            x.setRequestHeader('Content-Type', 'application/x-www-form-urlencoded');
            x.onload = function () {
                var r = JSON.parse(x.responseText).d;
                if (r.RetVal == -1) { top.location = r.RetData || '../index.aspx'; return; }
                if (r.RetVal == 10003) { location = r.RetData; return; }
                document.getElementById('msg').innerText = r.RetMsg;
                document.getElementById('otp').style.display = (r.RetVal == 10002) ? '' : 'none';
            };
            x.send('data=' + encodeURIComponent(JSON.stringify(data)));
            return false;
        }
        function login() {
            var f = document.forms[0];
            if (f.OTP.value) return post('Login2FA.json', { OTP: f.OTP.value });
            return post('Login.json', { Username: f.Username.value, Password: f.Password.value, RememberMe: f.RememberMe.checked });
        }
    </script>
</head>
<body>
    <form onsubmit="return login()">
        <label>User name <input name="Username" /></label>
        <label>Password <input name="Password" type="password" /></label>
        <label><input name="RememberMe" type="checkbox" /> Remember me</label>
        <span id="otp" style="display:none"><label>Pass-key <input name="OTP" /></label></span>
        <button type="submit">Sign in</button>
        <div id="msg"></div>
    </form>
</body>
</html>
