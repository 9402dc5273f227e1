// Splitter between the tree and the page of the ASP.NET output: dragging it resizes the tree.
function splitterDrag(bar, left) {
  bar.onmousedown = function () {
    document.onmousemove = function (e) { document.getElementById(left).style.width = e.clientX + "px"; };
    document.onmouseup = function () { document.onmousemove = null; };
  };
}
