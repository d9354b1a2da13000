function PlotTradingRatio(azi, cue, szTitle, szXLabel, szLegend, targetAzi, otherTarget, transposed)
% Stand-in for the experiment's trading-ratio plot: response azimuths (y) over the cue values (x)
% as points in a new figure, with their least-squares line; the slope (deg per unit of the cue)
% goes into the title. A numeric targetAzi is drawn as a dashed horizontal line; otherTarget is
% written into the figure; transposed = 1 adds "(transposed)" to the title.
  if nargin < 6, targetAzi = []; end
  if nargin < 7, otherTarget = []; end
  if nargin < 8, transposed = 0; end
  x = double(cue(:));
  y = double(azi(:));
  n = min(numel(x), numel(y));
  x = x(1:n);
  y = y(1:n);
  figure;
  plot(x, y, 'o');
  hold on;
  slope = NaN;
  if n >= 2 && sum((x - mean(x)) .^ 2) > 0
    slope = sum((x - mean(x)) .* (y - mean(y))) / sum((x - mean(x)) .^ 2);
    xl = [min(x), max(x)];
    plot(xl, mean(y) + slope * (xl - mean(x)), '-');
  end
  if isnumeric(targetAzi) && ~isempty(targetAzi)
    xl = xlim();
    plot(xl, [1 1] * targetAzi(1), '--k');
  end
  unit = regexp(szXLabel, '\[(.*)\]', 'tokens', 'once');
  if isempty(unit), unit = {'unit'}; end
  szFull = sprintf('%s - slope: %.3g deg/%s', szTitle, slope, unit{1});
  if isequal(transposed, 1), szFull = [szFull ' (transposed)']; end
  title(szFull);
  xlabel(szXLabel);
  ylabel('Response Azimuth [deg]');
  if n >= 2 && ~isnan(slope)
    legend(szLegend, 'least-squares fit');
  else
    legend(szLegend);
  end
  if ~isempty(otherTarget)
    if isnumeric(otherTarget), otherTarget = mat2str(otherTarget); end
    text(0.02, 0.95, ['Other target: ' otherTarget], 'Units', 'normalized');
  end
  grid on;
  hold off;
end
