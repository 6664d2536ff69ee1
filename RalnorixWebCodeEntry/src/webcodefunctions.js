// Browser side of WebCodeEntryControl: six boxes (5,5,5,5,5,1 characters) inside the
// control's outer tag. wce_Validate (registered by the control) makes the server callback;
// CodeValidated receives its result.

function wce_boxes(box) {
    return box.parentNode.getElementsByTagName("input");
}

function wce_index(box) {
    var boxes = wce_boxes(box);
    for (var i = 0; i < boxes.length; i++) {
        if (boxes[i] === box) return i;
    }
    return -1;
}

function wce_size(i) {
    return i == 5 ? 1 : 5;
}

// The boxes' names are "<control UniqueID>$tbctlN": the control's UniqueID is the callback
// target and comes back to CodeValidated as its context.
function wce_check(box) {
    var boxes = wce_boxes(box);
    var code = "";
    for (var i = 0; i < boxes.length; i++) code += boxes[i].value;
    var context = box.name.substring(0, box.name.lastIndexOf("$"));
    if (code.length == 26) {
        wce_Validate(code, context);
    } else {
        CodeValidated("", context);
    }
}

function wce_onKeyUp(e) {
    var box = e.target || e.srcElement;
    var i = wce_index(box);
    var upper = box.value.toUpperCase();
    if (box.value != upper) box.value = upper;
    if (box.value.length >= wce_size(i) && i < 5 && e.keyCode > 46) {
        wce_boxes(box)[i + 1].focus();
    }
    wce_check(box);
}

// Backspace in an empty box goes back to the box before it.
function wce_onKeyDown(e) {
    var box = e.target || e.srcElement;
    var i = wce_index(box);
    if (e.keyCode == 8 && box.value == "" && i > 0) {
        wce_boxes(box)[i - 1].focus();
    }
}

// The context menu stays available so that a code can be pasted with it.
function wce_onContextMenu() {
    return true;
}

// A pasted code (with or without dashes) fills the boxes from the one pasted into.
function wce_onContextPaste(e) {
    var box = e.target || e.srcElement;
    var data = e.clipboardData || window.clipboardData;
    if (!data) return;
    var text = data.getData("Text").replace(/[^0-9A-Za-z]/g, "").toUpperCase();
    var boxes = wce_boxes(box);
    for (var i = wce_index(box); i < boxes.length && text.length > 0; i++) {
        boxes[i].value = text.substring(0, wce_size(i));
        text = text.substring(wce_size(i));
    }
    if (e.preventDefault) e.preventDefault();
    e.returnValue = false;
    wce_check(box);
}

// result is the dashed code when the server found it valid, else empty.
function CodeValidated(result, context) {
    var first = document.getElementsByName(context + "$tbctl1")[0];
    if (!first) return;
    var target = document.getElementById(first.parentNode.getAttribute("EnableControl"));
    if (target) target.disabled = !result;
}
