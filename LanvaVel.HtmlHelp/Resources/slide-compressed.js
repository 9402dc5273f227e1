// Kept for pages that load it; the slide show lives in slideshow.js.
