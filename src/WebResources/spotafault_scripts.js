/* SpotAFault event viewer: the functions the page calls. */

function Spotafault_GetPageState() {
    var state = document.getElementById('pageState');
    if (!state) { return; }
    var parts = state.value.split(',');
    var filter = document.getElementById('filter');
    var list = document.getElementById('toggleList');
    if (filter) { parts[0] = filter.className; }
    if (list) { parts[1] = list.className; }
    state.value = parts[0] + ',' + parts[1];
}

function Spotafault_ToggleSection(header, sectionName, headerClass, sectionClass) {
    var section = document.getElementById(sectionName);
    header.className = headerClass;
    if (section) { section.className = sectionClass; }
    var next = headerClass == 'expand' ? ['collapse', 'view'] : ['expand', 'hide'];
    header.onclick = function () { return Spotafault_ToggleSection(header, sectionName, next[0], next[1]); };
    return false;
}

function Spotafault_Remove(elements) {
    for (var i = 0; i < elements.length; i++) {
        if (elements[i] && elements[i].parentNode) { elements[i].parentNode.removeChild(elements[i]); }
    }
}

function Spotafault_ValidateRegex() {
    var isRegex = document.getElementById('isRegex');
    if (isRegex && isRegex.checked) {
        try {
            new RegExp(document.getElementById('filterText').value);
        } catch (e) {
            alert(isValidRegexError);
            return false;
        }
    }
    return true;
}

function Spotafault_Confirm(name, text) {
    var buttons = document.getElementsByName(name);
    for (var i = 0; i < buttons.length; i++) {
        buttons[i].onclick = function () { return confirm(text); };
    }
}

/* Writes the elements of an event's XML into a container, one heading or name and value each. */
function Spotafault_XmlToHtml(node, container) {
    for (var child = node.firstChild; child; child = child.nextSibling) {
        if (child.nodeType != 1) { continue; }
        var text = child.firstChild && child.firstChild.nodeType == 3 && !child.firstChild.nextSibling;
        var name = document.createElement('p');
        name.className = 'h';
        name.appendChild(document.createTextNode(child.nodeName));
        container.appendChild(name);
        if (text) {
            var value = document.createElement('p');
            value.className = 'v';
            value.appendChild(document.createTextNode(child.firstChild.nodeValue));
            container.appendChild(value);
        } else {
            Spotafault_XmlToHtml(child, container);
        }
    }
}

function Spotafault_ShowDetails(button) {
    var item = button.parentNode;
    var shown = item.getElementsByTagName('div');
    if (shown.length) { Spotafault_Remove([shown[0]]); return false; }
    var details = document.createElement('div');
    details.className = 'ajax_details';
    details.appendChild(document.createTextNode(ajaxLoadingText));
    item.appendChild(details);
    var url = document.forms[0].action + '?a=' + encodeURIComponent(button.value);
    var token = document.getElementById('token');
    if (token) { url += '&token=' + token.value; }
    var request = new XMLHttpRequest();
    request.open('GET', url, true);
    request.onreadystatechange = function () {
        if (request.readyState != 4) { return; }
        details.innerHTML = '';
        var xml = request.responseXML;
        if (request.status != 200 || !xml || !xml.documentElement || xml.documentElement.getAttribute('type') != 'details') {
            details.appendChild(document.createTextNode(ajaxErrorText));
            return;
        }
        Spotafault_XmlToHtml(xml.documentElement, details);
    };
    request.send(null);
    return false;
}

function Spotafault_SetButtonAttributes() {
    Spotafault_Confirm('listExportItems', confirmExportAll);
    if (typeof confirmClearAll != 'undefined') { Spotafault_Confirm('listClearItems', confirmClearAll); }
    if (typeof confirmDeleteItem != 'undefined') { Spotafault_Confirm('itemDelete', confirmDeleteItem); }
    var buttons = document.getElementsByName('itemDetails');
    for (var i = 0; i < buttons.length; i++) {
        buttons[i].onclick = function () { return Spotafault_ShowDetails(this); };
    }
}
