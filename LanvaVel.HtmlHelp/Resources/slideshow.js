// Slide show: a click on a thumbnail shows its picture in the slide area above the list.
(function () {
  var shows = document.querySelectorAll("div.slideshow");
  for (var s = 0; s < shows.length; s++) {
    var area = document.createElement("img");
    area.className = "slidearea";
    var links = shows[s].getElementsByTagName("a");
    if (links.length) area.src = links[0].href;
    shows[s].insertBefore(area, shows[s].firstChild);
    for (var i = 0; i < links.length; i++)
      links[i].onclick = (function (href) { return function () { area.src = href; return false; }; })(links[i].href);
  }
})();
