// Page helpers for the hidden fields that MyBasePage registers.
function myAttachEvent(element, eventName, handler) {
    if (!element) return;
    if (element.addEventListener) element.addEventListener(eventName.replace(/^on/, ''), function (evt) {
        if (handler(evt) === false) { evt.preventDefault(); }
    }, false);
    else element.attachEvent(eventName, function () { return handler(window.event); });
}

function myField(name) {
    return document.getElementById(name);
}

myAttachEvent(window, 'onload', function () {
    // The scroll position posted with the form comes back in myScrollLeft/myScrollTop.
    var left = myField('myScrollLeft'), top = myField('myScrollTop');
    if (left && top && (left.value || top.value)) window.scrollTo(parseInt(left.value || '0', 10), parseInt(top.value || '0', 10));
    var scrollInto = myField('myScrollIntoViewControlId');
    if (scrollInto && document.getElementById(scrollInto.value)) document.getElementById(scrollInto.value).scrollIntoView(false);
    // Mono renders a disabled DropDownList with the class aspNetDisabled only, without the disabled
    // attribute that ASP.NET writes; disable those lists here so the browser does as with ASP.NET.
    Array.prototype.forEach.call(document.querySelectorAll('select.aspNetDisabled'), function (list) { list.disabled = true; });
    var focused = myField('myFocusedControl');
    if (focused && document.getElementById(focused.value)) document.getElementById(focused.value).focus();
    // __doPostBack calls form.onsubmit itself, so the handler goes there rather than to an event.
    var form = document.forms[0], previous = form.onsubmit;
    form.onsubmit = function () {
        if (previous && previous.apply(this, arguments) === false) return false;
        if (left) left.value = window.pageXOffset || document.documentElement.scrollLeft;
        if (top) top.value = window.pageYOffset || document.documentElement.scrollTop;
        var wait = document.getElementById('waitdiv');
        if (wait) wait.style.display = 'block';
        return true;
    };
});
