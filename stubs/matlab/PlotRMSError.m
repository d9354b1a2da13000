function PlotRMSError(x1, y1, x2, y2, szXLabel, szYLabel, szLegend1, szLegend2)
% Stand-in for the experiment's RMS error plot: the two series (x1, y1) and (x2, y2) with markers
% and lines in a new figure, with axis labels and a legend (of the series that have points).
  figure;
  hold on;
  h = [];
  names = {};
  if ~isempty(x1) && ~isempty(y1)
    h(end+1) = plot(x1(:), y1(:), '-o');
    names{end+1} = szLegend1;
  end
  if ~isempty(x2) && ~isempty(y2)
    h(end+1) = plot(x2(:), y2(:), '-s', 'Color', [0.85 0.33 0.1]);
    names{end+1} = szLegend2;
  end
  xlabel(szXLabel);
  ylabel(szYLabel);
  if ~isempty(h), legend(h, names); end
  grid on;
  box on;
  hold off;
end
