// Expand blocks, expanding pictures and copy blocks of the pages.
function expandcontent(link, id) {
  var block = document.getElementById(id);
  var open = block.style.display == "none";
  block.style.display = open ? "block" : "none";
  var img = link.getElementsByTagName("img")[0];
  if (img) img.src = img.src.replace(open ? "plus.gif" : "minus.gif", open ? "minus.gif" : "plus.gif");
}
function sweeptoggle(mode) {
  var divs = document.getElementsByTagName("div");
  for (var i = 0; i < divs.length; i++)
    if (divs[i].className == "switchcontent") divs[i].style.display = mode == "expand" ? "block" : "none";
}
function expandInit() { sweeptoggle("contract"); }
function expandImage(hideId, showId) {
  document.getElementById(hideId).style.display = "none";
  document.getElementById(showId).style.display = "inline";
}
function copyIt(img) {
  var text = img.parentNode.getElementsByTagName("div")[0].innerText;
  if (navigator.clipboard) navigator.clipboard.writeText(text);
}
