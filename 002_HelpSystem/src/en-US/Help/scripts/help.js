// Shows or hides the element with the given id.
function toggle(id) {
    var e = document.getElementById(id);
    e.style.display = e.style.display == "none" ? "" : "none";
}
