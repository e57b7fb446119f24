// Embeds a Flash chart or player: new SWFObject(movie, id, width, height, version).addVariable(...).write(divID); values go into the FlashVars as given (callers encode them).
function SWFObject(movie, id, width, height, version) {
    this.movie = movie; this.id = id; this.width = width; this.height = height; this.vars = [];
    this.addVariable = function (name, value) { this.vars.push(name + '=' + value); };
    this.addParam = function () { };
    this.write = function (divID) {
        var el = document.getElementById(divID);
        if (el) el.innerHTML = '<embed src="' + this.movie + '" id="' + this.id + '" width="' + this.width + '" height="' + this.height +
            '" flashvars="' + this.vars.join('&') + '" type="application/x-shockwave-flash"></embed>';
    };
}
