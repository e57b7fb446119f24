// Install wizard: shows one step of the form at a time (steps 1 to 6), checks the database
// and the serial number through the install page (install.aspx?DoAction=...) before moving on,
// and posts the form at step 6.
var steps = [["contentintro", "idIntro"], ["contentdatabase", "iddbinfo"], ["contentpersonal", "idpersonal"],
             ["contentsmtp", "idsmtp"], ["contentactinfo", "idactinfo"], ["contentinstall", "idinstall"]];

function showStep(n) {
    for (var i = 0; i < steps.length; i++) {
        document.getElementById(steps[i][0]).style.display = (i == n - 1) ? "" : "none";
        document.getElementById(steps[i][1]).style.fontWeight = (i == n - 1) ? "bold" : "normal";
    }
}

function isShown(id) {
    return document.getElementById(id).style.display != "none";
}

function field(name) {
    return document.frmInstall.elements[name].value;
}

// Asks the install page and hands its answer ("Status: 200" or "Status: 201") to done.
function ask(query, done) {
    var req = new XMLHttpRequest();
    req.open("GET", "install.aspx?" + query + "&nocache=" + new Date().getTime(), true);
    req.onreadystatechange = function () {
        if (req.readyState == 4) done(req.status == 200 && req.responseText.indexOf("Status: 200") >= 0);
    };
    req.send(null);
}

function step1() { showStep(1); }
function step2() { showStep(2); }

// Leaving the database step: the database must open and allow CREATE/DROP TABLE.
function step3() {
    if (!isShown("contentdatabase")) { showStep(3); return; }
    document.getElementById("checkingDB").style.display = "";
    document.getElementById("dbBack").disabled = true;
    document.getElementById("dbContinue").disabled = true;
    ask("DoAction=CheckDatabase&Server=" + encodeURIComponent(field("db_address")) + "&Database=" + encodeURIComponent(field("db_name")) +
        "&User=" + encodeURIComponent(field("db_username")) + "&Pass=" + encodeURIComponent(field("db_password")), function (ok) {
        document.getElementById("checkingDB").style.display = "none";
        document.getElementById("dbBack").disabled = false;
        document.getElementById("dbContinue").disabled = false;
        if (ok) showStep(3);
        else alert("The database could not be opened, or the user may not create tables. Please check the database information.");
    });
}

function step4() { showStep(4); }
function step5() { showStep(5); }

// Leaving the activation step: a blank serial installs a demo; a serial must match the
// email address and name of the personal information.
function step6() {
    if (field("act_serial") == "") { install(); return; }
    document.getElementById("actBack").disabled = true;
    document.getElementById("actContinue").disabled = true;
    ask("DoAction=CheckSerial&SerialNumber=" + encodeURIComponent(field("act_serial")) + "&EmailAddress=" + encodeURIComponent(field("usr_emailaddress")) +
        "&FullName=" + encodeURIComponent(field("usr_firstname") + " " + field("usr_lastname")), function (ok) {
        document.getElementById("actBack").disabled = false;
        document.getElementById("actContinue").disabled = false;
        if (ok) install();
        else alert("The serial number does not match your name and email address. Leave it blank to install a demo.");
    });
}

function install() {
    showStep(6);
    document.frmInstall.submit();
}
